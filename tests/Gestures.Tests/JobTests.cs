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

        /// <summary>
        /// Simeon's car repossession: the VALUE bar follows the car taken, falling when it is damaged and again when it
        /// is driven fast, and the value it has at the dealership is paid.
        /// </summary>
        [Fact]
        public void RepoValueFollowsTheCar()
        {
            using (var g = new Game())
            {
                int Value()
                {
                    g.R.Tick(); g.R.Tick();
                    var bar = GameOutput.Lines.Last(l => l.StartsWith("timer bars: VALUE:"));
                    return int.Parse(System.Text.RegularExpressions.Regex.Match(bar, @"\$(-?\d+)").Groups[1].Value);
                }
                g.Menu("Jobs & Heists", "Simeon: Car Repossessions");
                Assert.True(g.RunUntil(() => g.Shown("timer bars: VALUE:"), () => g.Autopilot(), 6000));
                var car = g.Me.CurrentVehicle;
                int whole = Value();
                car.Health = 600;
                int damaged = Value();
                car.Speed = 30;
                int fast = Value();
                car.Speed = 0;
                bool paid = g.RunUntil(() => g.JobOver, () => g.Autopilot(), 6000);
                Dump(g);
                Assert.True(damaged < whole, $"{damaged} < {whole}");
                Assert.True(fast < damaged, $"{fast} < {damaged}");
                Assert.True(paid);
                Assert.Equal(Game.StartMoney + damaged, g.Player.Money);
            }
        }

        /// <summary>A repossession is delivered and paid also when the player steps off at the dealership.</summary>
        [Theory]
        [InlineData("Simeon: Car Repossessions")]
        [InlineData("Simeon: Bike Repossessions")]
        public void RepoPaysWhenThePlayerStepsOffAtTheDealership(string job)
        {
            using (var g = new Game())
            {
                var drop = new GTA.Math.Vector3(-27f, -1083f, 26f);
                g.Menu("Jobs & Heists", job);
                bool over = g.RunUntil(() => g.JobOver, () =>
                {
                    g.Autopilot();
                    if (g.Me.IsInVehicle() && g.Me.Position.DistanceTo(drop) < 3) g.Me.Task.LeaveVehicle();
                }, 6000);
                Dump(g);
                Assert.All(g.R.Scripts, s => Assert.Null(s.Error));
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
                bool over = g.RunUntil(() => g.JobOver, () => StockadeDrive(g), 6000);
                Dump(g);
                Assert.True(over);
                Assert.True(g.Player.Money > Game.StartMoney);
                Assert.True(g.Shown("deposited"));
            }
        }

        /// <summary>Distract Cops: the player stays in the zone with a wanted level until the five-minute timer runs out.</summary>
        [Fact]
        public void DistractPaysAfterTheTimerWhileWanted()
        {
            using (var g = new Game())
            {
                g.Menu("Jobs & Heists", "Lester: Distract Cops");
                bool over = g.RunUntil(() => g.JobOver, () =>
                {
                    g.Autopilot(loseCops: false);
                    if (g.Player.WantedLevel < 1) g.Player.WantedLevel = 2;
                }, 8000);
                Dump(g);
                Assert.True(over);
                Assert.Equal(Game.StartMoney + 10000, g.Player.Money);
                Assert.True(g.Shown("TIME LEFT: 0:"));
            }
        }

        /// <summary>Diamond Casino: each approach and vault choice of the setup menu, through to the take paid.</summary>
        [Theory]
        [InlineData(0, 0, 0)]
        [InlineData(1, 1, 0)]
        [InlineData(2, 2, 1)]
        [InlineData(3, 0, 0)]
        public void CasinoHeistPaysTheTake(int approach, int vault, int suits)
        {
            using (var g = new Game())
            {
                g.Menu("Jobs & Heists", "Heist: Diamond Casino & Resort");
                for (int i = 0; i < approach; i++) g.Press("FrontendRight");
                g.Press("FrontendDown");
                for (int i = 0; i < vault; i++) g.Press("FrontendRight");
                g.Press("FrontendDown");
                for (int i = 0; i < suits; i++) g.Press("FrontendRight");
                g.Pick("Start Heist");
                bool over = g.RunUntil(() => g.JobOver, () => g.Autopilot(), 6000);
                Dump(g);
                Assert.True(over);
                Assert.True(g.Player.Money > Game.StartMoney);
                Assert.True(g.Shown("Lester deposited"));
                Assert.False(g.R.Blackout);
                Assert.Empty(g.R.Blips);
            }
        }

        /// <summary>
        /// Paleto Bay: getaway van, suits, weapons, crew, bank; it ends with the crowd held and the crew gone, pays
        /// nothing, asks for no more deliveries, and the jobs can be started again.
        /// </summary>
        [Fact]
        public void PaletoBayEndsAtTheBank()
        {
            using (var g = new Game())
            {
                var hideout = new GTA.Math.Vector3(2055, 3178, 44);
                g.Spots["Enter the ~y~bank."] = new GTA.Math.Vector3(-114, 6459, 31);
                g.Spots["Deliver the ~g~weapons ~w~to the ~y~van."] = hideout;
                g.Spots["Deliver the ~g~equipment ~w~to ~y~the van."] = hideout;
                g.Menu("Jobs & Heists", "Heist: Paleto Bay");
                bool crewGone() => !g.R.Entities.OfType<Ped>().Any(p => p.Model == PedHash.Michael || p.Model == PedHash.Trevor);
                bool over = g.RunUntil(() => g.Shown("Control the ~y~crowd.") && crewGone(), () => g.Autopilot(), 6000);
                Dump(g);
                Assert.True(over);
                Assert.True(g.Shown("Looks like we're all ready to begin the heist."));
                int end = GameOutput.Lines.Count;
                g.RunUntil(() => false, null, 100);
                Assert.DoesNotContain(GameOutput.Lines.Skip(end), l => l.StartsWith("subtitle: Deliver"));
                Assert.Equal(Game.StartMoney, g.Player.Money);
                Assert.False(g.Me.IsInvincible);
                Assert.False(g.Player.IgnoredByPolice);
                g.Menu("Jobs & Heists");
                Assert.True(g.Shown("menu opened: Jobs"));
            }
        }

        /// <summary>A job the player dies in ends: its blips go, nothing is paid, and the jobs can be started again.</summary>
        [Theory]
        [InlineData("Heist: Tug Boat")]
        [InlineData("Gerald: Last Play")]
        [InlineData("Lamar: It's A G Thing")]
        [InlineData("Heist: Humane Labs Raid")]
        [InlineData("Heist: Aircraft Carrier", "spl_stun_npc_master")]
        public void JobEndsWhenThePlayerDies(string job, string dieAt = null)
        {
            using (var g = new Game())
            {
                g.Menu("Jobs & Heists", job);
                Assert.True(dieAt == null ? g.RunUntil(() => g.R.Blips.Any(), null, 300)
                    : g.RunUntil(() => g.Shown(dieAt), () => g.Autopilot(), 3000));
                g.Me.Kill();
                bool ended = g.RunUntil(() => !g.R.Blips.Any(), null, 600);
                g.RunUntil(() => false, null, 50);
                Dump(g);
                Assert.True(ended);
                Assert.Equal(Game.StartMoney, g.Player.Money);
                Assert.False(g.R.Blackout);
                g.Menu("Jobs & Heists");
                Assert.True(g.Shown("menu opened: Jobs"));
            }
        }

        /// <summary>
        /// Free The Prisoners: a player the cops kill after the prisoners are freed is paid nothing, and the job ends, also
        /// at eight frames a second, where the respawn falls on the frame on which the job reads the wanted level.
        /// </summary>
        [Fact]
        public void PrisonBusPaysNothingWhenThePlayerDiesWanted()
        {
            using (var g = new Game())
            {
                g.R.FrameMs = 125;
                g.Menu("Jobs & Heists", "Job: Free The Prisoners");
                Assert.True(g.RunUntil(() => g.Shown("are fleeing"), () => g.Autopilot(loseCops: !g.Shown("from the ~y~Prison Bus")), 3000));
                Assert.True(g.Player.WantedLevel > 0);
                g.Me.Kill();
                g.RunUntil(() => false, null, 100);
                Dump(g);
                Assert.Equal(Game.StartMoney, g.Player.Money);
                Assert.DoesNotContain(g.R.Entities.OfType<Vehicle>(), v => v.Model == VehicleHash.PBus);
                g.Menu("Jobs & Heists");
                Assert.True(g.Shown("menu opened: Jobs"));
            }
        }

        /// <summary>A pickup taken on the frame it appears, by a player standing on its spot, leaves the game its frames.</summary>
        [Theory]
        [InlineData("Lester: High Priority Case")]
        [InlineData("Gerald: Last Play")]
        public void JobKeepsTheFrameWhenItsPickupIsTakenAtOnce(string job)
        {
            using (var g = new Game())
            {
                g.Menu("Jobs & Heists", job);
                Assert.True(g.RunUntil(() => g.R.Pickups.Any(), null, 300));
                g.Me.Position = g.R.Pickups.First().Position;
                g.RunUntil(() => false, null, 50);
                Dump(g);
                Assert.All(g.R.Scripts, s => Assert.Null(s.Error));
            }
        }

        /// <summary>A guard that wandered 55 m off, as its 60 m wander task lets it, goes with the others when the player dies.</summary>
        [Theory]
        [InlineData("Lester: High Priority Case")]
        [InlineData("Gerald: Last Play")]
        public void GuardThatWanderedOffGoesWhenThePlayerDies(string job)
        {
            using (var g = new Game())
            {
                g.Menu("Jobs & Heists", job);
                Assert.True(g.RunUntil(() => g.R.Blips.Count(b => b.Color == BlipColor.Red) >= 5, null, 300));
                var guard = g.R.Blips.Where(b => b.Color == BlipColor.Red).Select(b => b.Entity).OrderBy(e => e.Handle).ElementAt(4);
                guard.Position += new GTA.Math.Vector3(55, 0, 0);
                g.Me.Kill();
                Assert.True(g.RunUntil(() => !g.R.Blips.Any() && g.Me.IsAlive, null, 600));
                Dump(g);
                Assert.False(guard.Exists());
            }
        }

        /// <summary>
        /// The random job runs the job it draws to its end and pay, also after a casino heist the player dies in: each
        /// round fails the heist and draws again, until a Series A job (four of the sixteen) has been drawn and paid.
        /// </summary>
        [Fact]
        public void RandomJobRunsToItsEndAfterACasinoHeistThePlayerDiesIn()
        {
            using (var g = new Game())
            {
                g.Me.Weapons.Give(WeaponHash.StickyBomb, 5, false, true);
                bool series = false;
                for (int round = 0; round < 40 && !series; round++)
                {
                    g.Menu("Jobs & Heists", "Heist: Diamond Casino & Resort");
                    g.Pick("Start Heist");
                    Assert.True(g.RunUntil(() => g.R.Blips.Any(), null, 300));
                    g.Me.Kill();
                    Assert.True(g.RunUntil(() => !g.R.Blips.Any() && g.Me.IsAlive, null, 600));
                    int money = g.Player.Money, from = GameOutput.Lines.Count;
                    g.Menu("Jobs & Heists", "Random Job");
                    bool paid = g.RunUntil(() => g.Player.Money > money, () => StockadeDrive(g), 6000);
                    if (!paid) Dump(g);
                    Assert.True(paid);
                    series = GameOutput.Lines.Skip(from).Any(l => l.Contains("Trevor deposited"));
                    // A job may keep the frame a while after it pays (the tug boat half a minute).
                    g.RunUntil(() => false, null, 400);
                }
                Assert.True(series);
            }
        }

        static void StockadeDrive(Game g)
        {
            g.Autopilot();
            if ((g.LastSubtitle ?? "").Contains("Blow the"))
                foreach (var v in g.R.Entities.OfType<Vehicle>().Where(v => v.Model == VehicleHash.Stockade && v.Position.DistanceTo(g.Me.Position) < 30))
                    foreach (var d in new[] { VehicleDoor.BackLeftDoor, VehicleDoor.BackRightDoor, VehicleDoor.Trunk }) v.OpenDoor(d, false, true);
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
