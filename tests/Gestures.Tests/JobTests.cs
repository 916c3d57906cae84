using System.Linq;
using GTA;
using ScriptHost;
using Xunit;
using Xunit.Abstractions;

namespace Gestures.Tests
{
    public class JobTests
    {
        readonly ITestOutputHelper _out;
        public JobTests(ITestOutputHelper output) { _out = output; }

        /// <summary>Jobs a player ends by clearing the marked enemies, taking what is marked and delivering it.</summary>
        [Theory]
        [InlineData("Simeon: Car Repossessions")]
        [InlineData("Simeon: Bike Repossessions")]
        [InlineData("Mr Spoke: Bicycle Repossessions")]
        [InlineData("Lester: High Priority Case")]
        [InlineData("Lester: Assassination")]
        [InlineData("Gerald: Last Play")]
        [InlineData("Lamar: It's A G Thing")]
        [InlineData("Job: Sabotage")]
        [InlineData("Job: Free The Prisoners")]
        [InlineData("Series A: Bikers")]
        [InlineData("Series A: Coke")]
        [InlineData("Series A: Weed")]
        [InlineData("Series A: Meth")]
        [InlineData("Series A: Funding")]
        [InlineData("Heist: Humane Labs Raid")]
        [InlineData("Heist: Aircraft Carrier")]
        [InlineData("Heist: Tug Boat")]
        [InlineData("Job: Gang Hideouts")]
        [InlineData("Job: Gang Meetups")]
        public void JobPaysWhenPlayedThrough(string job, string place = null, float x = 0, float y = 0, float z = 0)
        {
            using (var g = new Game())
            {
                if (place != null) g.Spots[place] = new GTA.Math.Vector3(x, y, z);
                g.Menu("Jobs & Heists", job);
                bool over = g.RunUntil(() => g.JobOver, () => g.Autopilot(), 6000);
                foreach (var l in GameOutput.Lines.Where(l => !l.StartsWith("native") && !l.StartsWith("=="))) _out.WriteLine(l);
                _out.WriteLine($"player at {g.Me.Position} wanted {g.Player.WantedLevel} in {g.Me.CurrentVehicle?.Describe()}");
                foreach (var b in g.R.Blips) _out.WriteLine($"blip #{b.Handle} {b.Name} {b.Color} route={b.ShowRoute} at {b.Position} on {b.Entity?.Describe()}");
                foreach (var p in g.R.Pickups) _out.WriteLine($"pickup at {p.Position}");
                foreach (var v in g.R.Entities.OfType<Vehicle>()) _out.WriteLine($"{v.Describe()} at {v.Position}");
                Assert.True(over);
                Assert.True(g.Player.Money > Game.StartMoney);
            }
        }

        /// <summary>Stockade: the player comes with sticky bombs, and they blow the van's back doors open.</summary>
        [Fact]
        public void StockadePaysForTheDiamonds()
        {
            using (var g = new Game())
            {
                g.Me.Weapons.Give(WeaponHash.StickyBomb, 5, false, true);
                g.Menu("Jobs & Heists", "Heist: Stockade");
                bool over = g.RunUntil(() => g.JobOver, () =>
                {
                    g.Autopilot();
                    if ((g.LastSubtitle ?? "").Contains("Blow the"))
                        foreach (var v in g.R.Entities.OfType<Vehicle>().Where(v => v.Model == VehicleHash.Stockade && v.Position.DistanceTo(g.Me.Position) < 30))
                            foreach (var d in new[] { VehicleDoor.BackLeftDoor, VehicleDoor.BackRightDoor, VehicleDoor.Trunk }) v.OpenDoor(d, false, true);
                }, 6000);
                Dump(g);
                Assert.True(over);
                Assert.True(g.Player.Money > Game.StartMoney);
                Assert.True(g.Shown("deposited"));
            }
        }

        void Dump(Game g)
        {
            foreach (var l in GameOutput.Lines.Where(l => !l.StartsWith("native") && !l.StartsWith("=="))) _out.WriteLine(l);
            _out.WriteLine($"player at {g.Me.Position} wanted {g.Player.WantedLevel} in {g.Me.CurrentVehicle?.Describe()}");
            foreach (var b in g.R.Blips) _out.WriteLine($"blip #{b.Handle} {b.Name} {b.Color} route={b.ShowRoute} at {b.Position} on {b.Entity?.Describe()}");
            foreach (var v in g.R.Entities.OfType<Vehicle>()) _out.WriteLine($"{v.Describe()} at {v.Position}");
        }
    }
}
