using System.Collections.Generic;

namespace LuaEngine
{
    /// <summary>
    /// TCP client for a Zetta automation system, holding its login and the sites it follows. The
    /// link itself is the plain TCP client's; no Zetta protocol is spoken here.
    /// </summary>
    public class ZettaClientDataChannel : TcpRxClientDataChannel
    {
        public override string Type
        {
            get { return "zettaClient"; }
        }

        public string Username;
        public string Password;
        public bool AlertingEnabled;
        public bool ignoreQueueChanges;
        public List<zettaSite> myzettasites = new List<zettaSite>();
    }
}
