using System;
using System.Linq;
using GTA;
using GTA.Math;
using ScriptHost;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Gestures.Tests
{
    /// <summary>
    /// The script host runner's path: a fresh world and player, the mod's assembly loaded as the host loads it,
    /// menus worked with the frontend controls, and the world driven between frames as a player would.
    /// </summary>
    public sealed class Game : IDisposable
    {
        public readonly Runner R;

        public Game()
        {
            R = new Runner(null);
            R.Load(typeof(global::Gestures.Gestures).Assembly);
            R.Tick();
        }

        public Player Player => R.Player;
        public Ped Me => R.Player.Character;
        public bool Shown(string text) => GameOutput.Lines.Any(l => l.Contains(text));

        /// <summary>The caption of the item now selected in the open menu, as last drawn.</summary>
        public string Selected => GameOutput.Lines.LastOrDefault(l => l.StartsWith("== "))?.Split('\n').Select(l => l.TrimEnd('\r'))
            .FirstOrDefault(l => l.StartsWith(" > "))?.Substring(3);

        /// <summary>Places a job names in its subtitle only, which a player knows from the game's map.</summary>
        public readonly System.Collections.Generic.Dictionary<string, Vector3> Spots = new System.Collections.Generic.Dictionary<string, Vector3>();

        public string LastSubtitle => GameOutput.Lines.LastOrDefault(l => l.StartsWith("subtitle: "));

        public void Press(string chord) => R.Press(chord);

        /// <summary>Opens the main menu with Sprint+FrontendLeft and picks each caption in turn.</summary>
        public void Menu(params string[] path)
        {
            Press("Sprint+FrontendLeft");
            foreach (var caption in path) Pick(caption);
        }

        /// <summary>Moves down the open menu to the item and accepts it.</summary>
        public void Pick(string caption)
        {
            for (int i = 0; i < 40 && !(Selected ?? "").StartsWith(caption); i++) Press("FrontendDown");
            Assert.StartsWith(caption, Selected);
            Press("FrontendAccept");
        }

        /// <summary>Runs frames, calling drive before each, until done or the frame budget runs out.</summary>
        public bool RunUntil(Func<bool> done, Action drive = null, int frames = 20000)
        {
            for (int i = 0; i < frames; i++)
            {
                if (done()) return true;
                Hold = new Control[0];
                drive?.Invoke();
                R.Tick(Hold);
            }
            return done();
        }

        /// <summary>Controls held in the next frame.</summary>
        public Control[] Hold = new Control[0];
        int _frame;

        /// <summary>The job has paid out, or failed.</summary>
        public bool JobOver => Player.Money != StartMoney || Shown("failed");
        public const int StartMoney = 50000;

        /// <summary>
        /// Plays a job as a player would: shoots the enemies the map marks red, takes the pickups, goes where
        /// the route points (getting into a marked vehicle first), and loses the cops unless wanted is kept.
        /// </summary>
        public void Autopilot(bool loseCops = true)
        {
            if (loseCops) Player.WantedLevel = 0;
            bool takeOut = (LastSubtitle ?? "").Contains("Take out the");
            foreach (var b in R.Blips.ToList())
                if ((b.Color == BlipColor.Red || takeOut && b.Entity is Ped && b.Color != BlipColor.Green) && b.Entity != null && b.Entity.IsAlive) b.Entity.Health = 0;
            // At a marked spot the player keeps tapping the context button (E) for whatever is there.
            if (++_frame % 2 == 0) Hold = new[] { Control.Context };
            var pickup = R.Pickups.FirstOrDefault();
            if (pickup != null) { MoveTo(pickup.Position); return; }
            // Told to get (back) in, the player walks to the nearest empty vehicle and gets in.
            if (!Me.IsInVehicle() && (LastSubtitle ?? "").StartsWith("subtitle: Get ") && LastSubtitle.Contains(" in "))
            {
                var empty = R.Entities.OfType<Vehicle>().Where(c => c.IsAlive && !R.Entities.OfType<Ped>().Any(p => p.CurrentVehicle == c))
                    .OrderBy(c => c.Position.DistanceTo(Me.Position)).FirstOrDefault();
                if (empty != null) { Me.SetIntoVehicle(empty, VehicleSeat.Driver); return; }
            }
            // A place the job names only in its subtitle, with no blip on the map.
            var spot = Spots.FirstOrDefault(kv => (LastSubtitle ?? "").Contains(kv.Key));
            if (spot.Key != null) { MoveTo(spot.Value); return; }
            var target = R.Blips.LastOrDefault(b => b.Color == BlipColor.Red && b.Entity == null)
                ?? R.Blips.LastOrDefault(b => b.Color != BlipColor.Red && b.Entity is Vehicle v && v.IsAlive && !Me.IsInVehicle(v))
                ?? R.Blips.LastOrDefault(b => b.ShowRoute) ?? R.Blips.LastOrDefault(b => b.Color != BlipColor.Red && !(b.Entity is Ped && b.Color == BlipColor.Green));
            if (target == null) return;
            if (target.Entity is Vehicle v && !Me.IsInVehicle(v))
            {
                // A driven vehicle is caught up with; its driver is taken out when the job says so.
                string said = LastSubtitle ?? "";
                if (v.Driver != null && v.Driver.IsAlive && !said.Contains("Steal the ~b~")) { MoveTo(v.Position + new Vector3(2, 0, 0)); if (takeOut) v.Driver.Kill(); return; }
                Me.SetIntoVehicle(v, VehicleSeat.Driver);
                return;
            }
            // Whoever waits at the spot (a dealer, a contact) is walked up to.
            var there = target.Entity as Ped ?? R.Entities.OfType<Ped>().FirstOrDefault(p => p != Me && p.IsAlive && p.Weapons.Current.Hash == WeaponHash.Unarmed && p.Position.DistanceTo(target.Position) < 5);
            MoveTo(there != null ? there.Position + new Vector3(0.5f, 0, 0) : target.Position);
            // On foot at a marked spot where a vehicle waits, the player gets in.
            var car = R.Entities.OfType<Vehicle>().FirstOrDefault(c => c.IsAlive && c.Position.DistanceTo(target.Position) < 6);
            if (car != null && !Me.IsInVehicle() && Me.Position.DistanceTo(target.Position) < 1) Me.SetIntoVehicle(car, VehicleSeat.Driver);
        }

        /// <summary>Heads for a point at up to 30 units a frame, as fast as a player could get there.</summary>
        public void MoveTo(Vector3 to)
        {
            var d = to - Me.Position;
            float len = d.Length();
            Me.Position = len <= 30 ? to : Me.Position + d * (30 / len);
        }

        public void Dispose() => R.Dispose();
    }
}
