// Stand-in for the Windows Firewall COM server (HNetCfg.FwMgr / HNetCfg.FWOpenPort) on machines without COM.
// Managed classes implementing the NetFwTypeLib interfaces FWSetupAction calls: manager -> local policy ->
// current profile -> globally open ports. Keeps the real list of open ports (one per process, like the
// system's own) and writes each Add/Remove to the console. Compiled into FWSetupAction; used only off Windows.
using System;
using System.Collections;
using System.Collections.Generic;
using NetFwTypeLib;

namespace WindowsFirewallStandIn {
    public static class StandInFirewall {
        // Typed IEnumerable so callers outside this assembly need no NetFwTypeLib (embedded interop) types.
        public static readonly IEnumerable GloballyOpenPorts = new FwOpenPorts();

        // Same type names as Firewall.getInstance takes.
        public static object CreateInstance(string typeName) {
            if (typeName == "INetFwMgr") return new FwMgr();
            if (typeName == "INetOpenPort") return new FwOpenPort();
            return null;
        }
    }

    public class FwMgr : INetFwMgr {
        public INetFwPolicy LocalPolicy { get { return new FwPolicy(); } }
    }

    public class FwPolicy : INetFwPolicy {
        public INetFwProfile CurrentProfile { get { return new FwProfile(); } }
    }

    public class FwProfile : INetFwProfile {
        public INetFwOpenPorts GloballyOpenPorts { get { return (INetFwOpenPorts)StandInFirewall.GloballyOpenPorts; } }
    }

    public class FwOpenPort : INetFwOpenPort {
        public string Name { get; set; }
        public NET_FW_IP_PROTOCOL_ Protocol { get; set; } = NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP;
        public int Port { get; set; }

        public override string ToString() {
            return string.Format("{0}/{1} \"{2}\"", Port, FwOpenPorts.ProtocolName(Protocol), Name);
        }
    }

    public class FwOpenPorts : INetFwOpenPorts {
        private readonly List<INetFwOpenPort> ports = new List<INetFwOpenPort>();

        // As the real firewall: an entry with the same port and protocol is replaced.
        public void Add(INetFwOpenPort port) {
            lock (ports) {
                ports.RemoveAll(p => p.Port == port.Port && p.Protocol == port.Protocol);
                ports.Add(port);
            }
            Console.WriteLine("Firewall: opened port {0}", port);
        }

        public void Remove(int portNumber, NET_FW_IP_PROTOCOL_ ipProtocol) {
            int removed;
            lock (ports) removed = ports.RemoveAll(p => p.Port == portNumber && p.Protocol == ipProtocol);
            Console.WriteLine(removed > 0 ? "Firewall: closed port {0}/{1}" : "Firewall: port {0}/{1} was not open",
                portNumber, ProtocolName(ipProtocol));
        }

        public IEnumerator GetEnumerator() {
            lock (ports) return ports.ToArray().GetEnumerator();
        }

        internal static string ProtocolName(NET_FW_IP_PROTOCOL_ p) {
            return p.ToString().Replace("NET_FW_IP_PROTOCOL_", "");
        }
    }
}
