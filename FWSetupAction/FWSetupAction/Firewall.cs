using System;
using System.Collections.Generic;
using System.Linq;
using NetFwTypeLib;


namespace FWSetupAction {
    public class Firewall {

        protected int[] discoPorts = { 9090, 11111 };

        protected INetFwProfile fwProfile;
        public void openFirewall() {
            setProfile();

            // Windows Firewall - add ports to the globally open ports list .. 

            INetFwOpenPorts ports = fwProfile.GloballyOpenPorts;

            foreach (int discoPort in discoPorts) {
                INetFwOpenPort port = (INetFwOpenPort)getInstance("INetOpenPort");

                port.Port = discoPort;
                port.Protocol = NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP;
                port.Name = "pelviRia Wiz Webservice Port";

                ports.Add(port);
            }
            ports = null;
        }

        public void closeFirewall() {
            setProfile();

            // Windows Firewall - remove ports from the globally open ports list .. 
            foreach (int discoPort in discoPorts) {
                fwProfile.GloballyOpenPorts.Remove(discoPort, NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP);
            }
        }

        protected void setProfile() {
            //Get a fast type to the Firewall manager object in the dynamic world.
            INetFwMgr fwMgr = (INetFwMgr)getInstance("INetFwMgr");
            //Get a fast typed variable to the local policy object.
            INetFwPolicy fwPolicy = fwMgr.LocalPolicy;
            //Get a fast type to the current profile.
            fwProfile = fwPolicy.CurrentProfile;

            fwPolicy = null;
        }

        protected object getInstance(String typeName) {
            // the uuid.. server is a fixed value.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT) return WindowsFirewallStandIn.StandInFirewall.CreateInstance(typeName);
            if (typeName == "INetFwMgr")
                return Activator.CreateInstance(
                    Type.GetTypeFromCLSID(new Guid("{304CE942-6E39-40D8-943A-B913C40C9CD4}")));
            if (typeName == "INetAuthApp")
                return Activator.CreateInstance(
                    Type.GetTypeFromCLSID(new Guid("{EC9846B3-2762-4A6B-A214-6ACB603462D2}")));
            if (typeName == "INetOpenPort")
                return Activator.CreateInstance(
                    Type.GetTypeFromCLSID(new Guid("{0CA545C6-37AD-4A6C-BF92-9F7610067EF5}")));

            return null;
        }


        static void Main(string[] args) {
            Firewall fw = new Firewall();
            fw.openFirewall();
        }


    }
}
