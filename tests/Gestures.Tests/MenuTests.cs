using System.Linq;
using GTA;
using Xunit;

namespace Gestures.Tests
{
    public class MenuTests
    {
        [Fact]
        public void MainMenuOpensOnSprintFrontendLeft()
        {
            using (var g = new Game())
            {
                g.Press("Sprint+FrontendLeft");
                Assert.True(g.Shown("== Options =="));
                Assert.Equal("Purchase Health - $2,500", g.Selected);
            }
        }

        [Fact]
        public void BuyArmorChargesFiveThousand()
        {
            using (var g = new Game())
            {
                g.Menu("Purchase Armor");
                Assert.Equal(100, g.Me.Armor);
                Assert.Equal(45000, g.Player.Money);
            }
        }
    }
}
