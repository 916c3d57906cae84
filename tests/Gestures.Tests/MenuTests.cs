/*
 * xUnit tests that drive the mod's menus through a `Game` harness. Each test opens a fresh `Game`
 * in a `using` block and sets up player, ped or vehicle state. It then sends frontend control
 * presses with `Press`, or reaches items with `Menu` and `Pick`. Frames are advanced with `R.Tick`
 * or `RunUntil`, and the test asserts on the resulting game state or on the text the harness
 * recorded as shown.
 */
using System.Linq;
using GTA;
using GTA.Native;
using Xunit;

namespace Gestures.Tests
{
    /// <summary>The menu items that are no job: each picked from the mod's menus with the frontend controls.</summary>
    public class MenuTests
    {
        /// <summary>
        /// Reads the drawable index in the given component slot of the player's ped through the
        /// native call. The tests below use it for slots 2, 8 and 9 to see clothing changes.
        /// </summary>
        static int Drawable(Game g, int slot) => Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, g.Me, slot);

        [Fact]
        public void MainMenuOpensOnSprintFrontendLeft()
        {
            using (var g = new Game())
            {
                // The same `Sprint+FrontendLeft` chord both opens and closes the main menu. The
                // first press shows the Options title, and the second press reports it closed.
                g.Press("Sprint+FrontendLeft");
                Assert.True(g.Shown("== Options =="));
                Assert.Equal("Purchase Health - $2,500", g.Selected);
                g.Press("Sprint+FrontendLeft");
                Assert.True(g.Shown("menu closed: Options"));
            }
        }

        [Fact]
        public void BuyHealthAndArmorCharge()
        {
            using (var g = new Game())
            {
                // Health starts below the 200 the purchase restores to, so the rise from 120 to
                // 200 proves the item acted.
                g.Me.Health = 120;
                g.Menu("Purchase Health");
                Assert.Equal(200, g.Me.Health);
                g.Menu("Purchase Armor");
                Assert.Equal(100, g.Me.Armor);
                // Both purchases are charged in order. For example, health costs 2,500 and armor
                // 5,000, so the balance is `StartMoney` minus 7,500.
                Assert.Equal(Game.StartMoney - 2500 - 5000, g.Player.Money);
            }
        }

        [Fact]
        public void BribeClearsTheWantedLevel()
        {
            using (var g = new Game())
            {
                g.Player.WantedLevel = 3;
                g.Menu("Bribe Authorities");
                Assert.Equal(0, g.Player.WantedLevel);
                // The bribe clears wanted level 3 and charges 50,000.
                Assert.Equal(Game.StartMoney - 50000, g.Player.Money);
            }
        }

        /// <summary>Short of money, nothing is bought or charged, and the player is told.</summary>
        [Fact]
        public void PurchasesNeedTheMoney()
        {
            using (var g = new Game())
            {
                // 1,000 is below the cheapest price, the 2,500 for health, so all three items must
                // refuse. Health, armor, wanted level and money must stay as set, and one message
                // is shown per refusal.
                g.Player.Money = 1000;
                g.Player.WantedLevel = 2;
                g.Me.Health = 120;
                g.Menu("Purchase Health");
                g.Pick("Purchase Armor");
                g.Pick("Bribe Authorities");
                Assert.Equal(120, g.Me.Health);
                Assert.Equal(0, g.Me.Armor);
                Assert.Equal(2, g.Player.WantedLevel);
                Assert.Equal(1000, g.Player.Money);
                Assert.True(g.Shown("You don't have enough money to purchase health."));
                Assert.True(g.Shown("You don't have enough money to purchase armor."));
                Assert.True(g.Shown("You don't have enough money to bribe the authorities."));
            }
        }

        [Fact]
        public void SuicideKillsThePlayer()
        {
            using (var g = new Game())
            {
                g.Menu("Commit Suicide");
                // The assert after `RunUntil` checks death itself, so the test fails if the wait
                // ends without the player dying.
                g.RunUntil(() => g.Me.IsDead, null, 30);
                Assert.True(g.Me.IsDead);
                Assert.True(g.Shown("\"Pimp_Gunshot\""));
            }
        }

        [Fact]
        public void PassiveModeGuardsThePlayerUntilUnchecked()
        {
            using (var g = new Game())
            {
                // Wanted level is cleared first, so passive mode is tested from a clean police
                // state.
                g.Player.WantedLevel = 0;
                g.Menu("Passive Mode");
                // One tick runs between toggling and asserting, so effects applied during the
                // update are seen. Alpha 170 marks the player as partly transparent.
                g.R.Tick();
                Assert.True(g.Player.IsInvincible);
                Assert.True(g.Player.IgnoredByEveryone);
                Assert.Equal(170, g.Me.Alpha);
                Assert.True(g.Player.IgnoredByPolice);
                // Unticking the same checkbox must reverse invincibility and both ignore flags
                // after one more tick.
                g.Pick("Passive Mode");
                g.R.Tick();
                Assert.False(g.Player.IsInvincible);
                Assert.False(g.Player.IgnoredByEveryone);
                Assert.False(g.Player.IgnoredByPolice);
            }
        }

        [Fact]
        public void NightAndThermalVisionSwitchEachOther()
        {
            using (var g = new Game())
            {
                g.Menu("Night Vision");
                g.R.Tick();
                Assert.True(g.Shown("native SET_NIGHTVISION(True)"));
                g.Pick("Thermal Vision");
                // Two ticks run before checking that thermal vision came on and night vision was
                // switched off by the native call.
                g.R.Tick(); g.R.Tick();
                Assert.True(g.Shown("thermal vision on"));
                Assert.True(g.Shown("native SET_NIGHTVISION(False)"));
            }
        }

        /// <summary>Franklin's mask: on lowers the wanted level and caps it at 3; off puts the hair back and lifts the cap.</summary>
        [Fact]
        public void BalaclavaGoesOnAndOff()
        {
            using (var g = new Game())
            {
                // Puts drawable 7 in slot 2 before the mask goes on, so the test can confirm slot
                // 2 holds 7 again once the mask is removed.
                GTA.Native.Function.Call(Hash.SET_PED_COMPONENT_VARIATION, g.Me, 2, 7, 0, 0);
                // Wanted level 4 is above the cap of 3 set by the mask, so it must drop to 3.
                g.Player.WantedLevel = 4;
                g.Menu("Player Options", "Balaclava");
                g.RunUntil(() => Drawable(g, 8) == 4, null, 30);
                Assert.Equal(4, Drawable(g, 8));
                Assert.Equal(3, g.Player.WantedLevel);
                Assert.Equal(3, GTA.Game.MaxWantedLevel);
                g.Pick("Balaclava");
                g.RunUntil(() => Drawable(g, 8) == 0, null, 30);
                Assert.Equal(7, Drawable(g, 2));
                // Removing the mask lifts the cap back to 5.
                Assert.Equal(5, GTA.Game.MaxWantedLevel);
            }
        }

        [Fact]
        public void RebreatherAndDuffelBagToggle()
        {
            using (var g = new Game())
            {
                g.Menu("Player Options", "Rebreather");
                g.RunUntil(() => g.Shown("native SET_PED_PROP_INDEX"), null, 30);
                // Prop slot 1 holds index 0 while the rebreather is worn and -1 after all props
                // are cleared.
                Assert.Equal(0, Function.Call<int>(Hash.GET_PED_PROP_INDEX, g.Me, 1));
                g.Pick("Rebreather");
                g.RunUntil(() => g.Shown("native CLEAR_ALL_PED_PROPS"), null, 30);
                Assert.Equal(-1, Function.Call<int>(Hash.GET_PED_PROP_INDEX, g.Me, 1));
                g.Pick("Duffel Bag");
                // The duffel bag changes slot 9 between 1 and 0 on each pick, with no frames run
                // in between.
                Assert.Equal(1, Drawable(g, 9));
                g.Pick("Duffel Bag");
                Assert.Equal(0, Drawable(g, 9));
            }
        }

        [Fact]
        public void FacialExpressionIsSetFromItsList()
        {
            using (var g = new Game())
            {
                g.Menu("Player Options");
                g.Pick("Facial Expression");
                // One step right in the expression list, then accept, applies `mood_Angry_1`.
                g.Press("FrontendRight");
                g.Press("FrontendAccept");
                Assert.True(g.Shown("\"mood_Angry_1\""));
            }
        }

        [Fact]
        public void GestureChosenInTheListPlaysOnSprintFrontendRight()
        {
            using (var g = new Game())
            {
                g.Menu("Player Options");
                g.Pick("Gestures");
                // Two steps right choose the gesture. `Sprint+FrontendLeft` then closes the menu,
                // and `Sprint+FrontendRight` plays the chosen face-palm animation.
                g.Press("FrontendRight");
                g.Press("FrontendRight");
                g.Press("Sprint+FrontendLeft");
                g.Press("Sprint+FrontendRight");
                Assert.Equal("play animation anim@mp_player_intcelebrationmale@face_palm face_palm", g.Me.LastTask);
            }
        }

        /// <summary>The vehicle menu, there only while in a vehicle: repair, and each of its lists picked once.</summary>
        [Fact]
        public void VehicleMenuRepairsAndSwitches()
        {
            using (var g = new Game())
            {
                var car = World.CreateVehicle(VehicleHash.Baller2, g.Me.Position);
                g.Me.SetIntoVehicle(car, VehicleSeat.Driver);
                car.Health = 500;
                // A tick after seating the player lets the mod see the vehicle before its menu is
                // opened.
                g.R.Tick();
                g.Menu("Vehicles", "Repair Vehicle");
                // Repair takes health from 500 to 1,000 and charges 15,000.
                Assert.Equal(1000, car.Health);
                Assert.Equal(Game.StartMoney - 15000, g.Player.Money);
                g.Menu("Vehicles", "Vehicle Doors");
                // One step right and accept opens the front-left door, and a second accept closes
                // it. Two steps left then pick the entry that opens both hood and trunk.
                g.Press("FrontendRight");
                g.Press("FrontendAccept");
                Assert.True(car.IsDoorOpen(VehicleDoor.FrontLeftDoor));
                g.Press("FrontendAccept");
                Assert.False(car.IsDoorOpen(VehicleDoor.FrontLeftDoor));
                g.Press("FrontendLeft"); g.Press("FrontendLeft");
                g.Press("FrontendAccept");
                Assert.True(car.IsDoorOpen(VehicleDoor.Hood) && car.IsDoorOpen(VehicleDoor.Trunk));
                // Each remaining list is moved one step right and accepted once. The engine stops,
                // the front neon turns on, the headlights go off and the radio is disabled.
                g.Pick("Engine"); g.Press("FrontendRight"); g.Press("FrontendAccept");
                Assert.False(car.EngineRunning);
                g.Pick("Neon Lights"); g.Press("FrontendRight"); g.Press("FrontendAccept");
                Assert.True(car.IsNeonLightsOn(VehicleNeonLight.Front));
                g.Pick("Headlights"); g.Press("FrontendRight"); g.Press("FrontendAccept");
                Assert.False(car.LightsOn);
                g.Pick("Radio"); g.Press("FrontendRight"); g.Press("FrontendAccept");
                Assert.False(car.IsRadioEnabled);
            }
        }

        /// <summary>The EMP checkbox blacks the city out until it is unticked, outside a job and while one runs.</summary>
        [Theory]
        [InlineData(null)]
        [InlineData("Lester: Distract Cops")]
        public void EmpBlacksOutUntilUnticked(string job)
        {
            using (var g = new Game())
            {
                // A null job tests the EMP outside a job. Otherwise the job is started and run for
                // 50 steps on a condition that is always false, so the job is running when the EMP
                // is used.
                if (job != null)
                {
                    g.Menu("Jobs & Heists", job);
                    g.RunUntil(() => false, null, 50);
                }
                g.Menu("EMP");
                g.R.Tick();
                // The blackout flag is read from the harness's `R`, and a tick follows each
                // toggle.
                Assert.True(g.R.Blackout);
                g.Pick("EMP");
                g.R.Tick();
                Assert.False(g.R.Blackout);
            }
        }
    }
}
