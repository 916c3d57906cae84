// Stand-in for the script host (GTA.Script and the host that loads and ticks scripts), with its runner: it creates
// the world and the player, creates each Script found in the script assemblies as the host does, ticks them once a
// frame on their own threads (Wait/Yield hand the frame back from inside a Tick handler), and reads the game
// controls a player presses, one control or '+'-joined chord per line, from standard input.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using GTA;
using GTA.Math;

namespace GTA
{
    public abstract class Script
    {
        public event EventHandler Tick;
        internal void RaiseTick() => Tick?.Invoke(this, EventArgs.Empty);

        /// <summary>Pauses the calling script for at least the given game time, letting the game run frames meanwhile.</summary>
        public static void Wait(int ms)
        {
            int end = Game.GameTime + ms;
            do Yield(); while (Game.GameTime < end);
        }

        /// <summary>Hands the rest of this frame back to the game.</summary>
        public static void Yield()
        {
            var t = ScriptHost.ScriptThread.Current ?? throw new InvalidOperationException("Wait/Yield outside a script thread");
            t.Yield();
        }
    }
}

namespace ScriptHost
{
    /// <summary>What the game shows or is asked to do, one line each; a line shown in the last frame is not repeated.</summary>
    public static class GameOutput
    {
        public static TextWriter Writer = Console.Out;
        public static readonly List<string> Lines = new List<string>();
        static HashSet<string> _now = new HashSet<string>(), _before = new HashSet<string>();

        public static void Line(string text)
        {
            if (!_now.Add(text) || _before.Contains(text)) return;
            Lines.Add(text);
            Writer?.WriteLine(text);
        }

        internal static void NextFrame() { _before = _now; _now = new HashSet<string>(); }
        internal static void Clear() { Lines.Clear(); _now.Clear(); _before.Clear(); }
    }

    /// <summary>One script's own thread: it runs only while the host waits for it, until it yields the frame.</summary>
    public sealed class ScriptThread
    {
        [ThreadStatic] static ScriptThread _current;
        public static ScriptThread Current => _current;
        readonly SemaphoreSlim _resume = new SemaphoreSlim(0), _yielded = new SemaphoreSlim(0);
        readonly Thread _thread;
        public Script Script { get; }
        public Exception Error { get; private set; }

        internal ScriptThread(Script script)
        {
            Script = script;
            _thread = new Thread(Run) { IsBackground = true, Name = script.GetType().Name };
            _thread.Start();
        }

        void Run()
        {
            _current = this;
            _resume.Wait();
            try
            {
                while (true) { Script.RaiseTick(); Yield(); }
            }
            catch (ThreadAbortException) { }
            catch (Exception e)
            {
                Error = e;
                GameOutput.Line("script " + Script.GetType().Name + " aborted: " + e);
                _yielded.Release();
            }
        }

        internal void Yield() { _yielded.Release(); _resume.Wait(); }

        internal void Step()
        {
            if (Error != null) return;
            _resume.Release();
            // A script that keeps the frame for ten seconds without yielding is stopped, as a hung script.
            if (_yielded.Wait(TimeSpan.FromSeconds(10))) return;
            Error = new TimeoutException("script " + Script.GetType().Name + " did not yield the frame");
            GameOutput.Line(Error.Message);
            Abort();
        }

        internal void Abort() { try { _thread.Abort(); } catch (PlatformNotSupportedException) { } }
    }

    /// <summary>The game and its script host: one world, its player, the loaded scripts and the frame clock.</summary>
    public sealed class Runner : IDisposable
    {
        public static readonly Vector3 Spawn = new Vector3(-1037f, -2737f, 20f), Hospital = new Vector3(340f, -1396f, 32f);
        readonly List<ScriptThread> _scripts = new List<ScriptThread>();
        int _diedAt = -1;

        /// <summary>Game time that passes in one frame.</summary>
        public int FrameMs { get; set; } = 100;

        public Runner(TextWriter output)
        {
            GameOutput.Writer = output;
            GameOutput.Clear();
            World.All.Clear(); World.Blips.Clear(); World.Pickups.Clear(); World.LoadedModels.Clear();
            World.Pressed = new HashSet<Control>(); World.PressedBefore = new HashSet<Control>();
            World.Time = 0; World.Blackout = false; Game.MaxWantedLevel = 5;
            World.ThePlayer = new Player(World.CreatePed(PedHash.Franklin, Spawn));
        }

        public Player Player => World.ThePlayer;
        public IEnumerable<Entity> Entities => World.All;
        public IEnumerable<Blip> Blips => World.Blips;
        public IEnumerable<Pickup> Pickups => World.Pickups;
        public IReadOnlyList<ScriptThread> Scripts => _scripts;
        public bool Blackout => World.Blackout;

        /// <summary>Creates every script class of the assembly, as the host does with the assemblies in its scripts folder.</summary>
        public void Load(Assembly assembly)
        {
            foreach (var type in assembly.GetTypes().Where(t => t.IsSubclassOf(typeof(Script)) && !t.IsAbstract))
            {
                GameOutput.Line("loading script " + type.FullName);
                _scripts.Add(new ScriptThread((Script)Activator.CreateInstance(type)));
            }
        }

        /// <summary>Runs one frame with the given controls held down.</summary>
        public void Tick(params Control[] held)
        {
            World.PressedBefore = World.Pressed;
            World.Pressed = new HashSet<Control>(held);
            World.Time += FrameMs;
            GameOutput.NextFrame();
            UpdateWorld();
            foreach (var s in _scripts) s.Step();
        }

        /// <summary>Presses a control or a '+'-joined chord for one frame, then lets go of it for one frame.</summary>
        public void Press(string chord)
        {
            Tick(chord.Split('+').Select(c => (Control)Enum.Parse(typeof(Control), c.Trim(), true)).ToArray());
            Tick();
        }

        void UpdateWorld()
        {
            var me = Player.Character;
            foreach (var p in World.Pickups.Where(p => p.Position.DistanceTo(me.Position) < 2f).ToList())
            {
                p.Delete();
                GameOutput.Line("picked up " + p.Type);
            }
            // A dead player wakes up at the hospital five seconds later, with no wanted level.
            if (!me.IsDead) { _diedAt = -1; return; }
            if (_diedAt < 0) _diedAt = World.Time;
            if (World.Time - _diedAt < 5000) return;
            me.InVehicle = null;
            me.Health = 200;
            me.Position = Hospital;
            Player.WantedLevel = 0;
            GameOutput.Line("player respawned at hospital");
        }

        public void Dispose()
        {
            foreach (var s in _scripts) s.Abort();
            _scripts.Clear();
        }

        public static int Main(string[] args)
        {
            var runner = new Runner(Console.Out);
            string dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scripts");
            var files = args.Length > 0 ? args : Directory.Exists(dir) ? Directory.GetFiles(dir, "*.dll") : new string[0];
            if (files.Length == 0) { Console.Error.WriteLine("no script assembly: build the scripts into " + dir + " or name them"); return 1; }
            foreach (var f in files) runner.Load(Assembly.LoadFrom(Path.GetFullPath(f)));
            runner.Tick();
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                line = line.Trim();
                try
                {
                    // An empty line lets one second of game time pass.
                    if (line.Length == 0) for (int i = 0; i < 1000 / runner.FrameMs; i++) runner.Tick();
                    else runner.Press(line);
                }
                catch (ArgumentException) { Console.Error.WriteLine("unknown control in: " + line + " (known: " + string.Join(", ", Enum.GetNames(typeof(Control))) + ")"); }
            }
            runner.Dispose();
            return 0;
        }
    }
}
