using System.Linq;
using FWSetupAction;
using WindowsFirewallStandIn;
using Xunit;

namespace CsTests {
    public class FirewallTests {
        static string[] OpenPorts() {
            return StandInFirewall.GloballyOpenPorts.Cast<object>().Select(p => p.ToString()).OrderBy(p => p).ToArray();
        }

        [Fact]
        public void OpenThenCloseFirewall() {
            new Firewall().openFirewall();
            Assert.Equal(new[] { "11111/TCP \"pelviRia Wiz Webservice Port\"", "9090/TCP \"pelviRia Wiz Webservice Port\"" }, OpenPorts());
            new Firewall().closeFirewall();
            Assert.Empty(OpenPorts());
        }
    }
}
