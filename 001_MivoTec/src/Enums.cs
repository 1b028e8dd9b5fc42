/*
 * Enumerations for a node's control mode and its redundancy role.
 */
namespace MivoTec
{
    public enum ControlMode
{
    auto,
    manual
}
    public enum ServerStatus
    {
        main = 1,
        standby = 0,
        forcedmain = 2,
        intimeout = 3
    }
}
