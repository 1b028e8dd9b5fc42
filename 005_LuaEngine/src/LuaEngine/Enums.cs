/*
 * Declares three enums of named states and codes, each member numbered implicitly from zero in
 * declaration order.
 */
namespace LuaEngine
{
    /// <summary>
    /// none is value 0, so an unset PathfinderLoginStatus holds it.
    /// </summary>
    public enum PathfinderLoginStatus
    {
        none,
        failed,
        successful,
        awaitingservicesloadedflag,
        servicesloadedflagdelaywaiting
    }

    /// <summary>
    /// VER is 0 and TZD is 12; inserting a member shifts all later values.
    /// </summary>
    public enum ResponseType
    {
        VER,
        SET,
        SRC,
        DST,
        MTR,
        GPO,
        GPI,
        LVL,
        ERROR,
        CFGGPO,
        DEC,
        ENC,
        TZD
    }

    public enum PathfinderCoreProperty
    {
        Clustering,
        DeviceEmulators,
        Devices,
        LegacyPanels,
        LogicFlows,
        Logs,
        MemorySlots,
        Meters,
        PropertyGroups,
        Requests,
        Routers,
        Scenes,
        System,
        TimeEvents,
        UpdateModerators,
        UserPanels,
        Users,
        indi,
        login,
        get,
        sub,
        unsub
    }

}
