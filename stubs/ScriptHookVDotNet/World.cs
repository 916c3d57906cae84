// Stand-in for the game as the script host shows it to scripts (GTA namespace: Game, World, UI, Player, Entity,
// Ped, Vehicle, Prop, Blip, Pickup, Tasks, weapons, Model and the enums the scripts use): an in-memory world that
// keeps the player, the entities scripts create and their state, and prints what a script asks of it.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using GTA.Math;
using ScriptHost;

namespace GTA
{
    public enum Control { Sprint = 21, Context = 51, FrontendDown = 187, FrontendUp = 188, FrontendLeft = 189, FrontendRight = 190, FrontendAccept = 201, FrontendCancel = 202 }
    public enum BlipColor { White = 0, Red = 1, Green = 2, Blue = 3, Yellow = 5 }
    public enum BlipSprite { Standard, Safehouse, PoliceOfficer, ArmoredTruck, Van, Lester, GetawayCar, SportsCar, Deathmatch, PlaneDrop, CratePickup, Package, Boat, GangVehicle, EnemyHeliSpin, Yacht }
    public enum VehicleSeat { Any = -3, Driver = -1, Passenger = 0, LeftRear = 1, RightRear = 2 }
    public enum VehicleDoor { FrontLeftDoor, FrontRightDoor, BackLeftDoor, BackRightDoor, Hood, Trunk }
    public enum VehicleNeonLight { Left, Right, Front, Back }
    public enum VehicleLockStatus { Unlocked = 1, Locked = 2 }
    public enum VehicleColor { MatteBlack = 12, MatteWhite = 131 }
    public enum PickupType : uint { CustomScript = 0x2C014CA6, MoneyCaseMp = 0x1E9A99F8 }
    public enum MarkerType { VerticalCylinder = 1 }
    public enum Bone { PH_L_Hand = 60309 }
    public enum Font { ChaletLondon = 0 }

    public struct Model
    {
        public int Hash { get; }
        readonly string _name;
        public Model(int hash) { Hash = hash; _name = null; }
        public Model(string name) { Hash = Game.GenerateHash(name); _name = name; }
        public Model(VehicleHash hash) : this(unchecked((int)hash)) { }
        public Model(PedHash hash) : this(unchecked((int)hash)) { }
        public static implicit operator Model(int hash) => new Model(hash);
        public static implicit operator Model(string name) => new Model(name);
        public static implicit operator Model(PedHash hash) => new Model(hash);
        public static implicit operator Model(VehicleHash hash) => new Model(hash);
        public static bool operator ==(Model a, Model b) => a.Hash == b.Hash;
        public static bool operator !=(Model a, Model b) => a.Hash != b.Hash;
        public override bool Equals(object o) => o is Model m && m.Hash == Hash;
        public override int GetHashCode() => Hash;
        public bool IsLoaded => World.LoadedModels.Contains(Hash);
        public void Request() => World.LoadedModels.Add(Hash);
        /// <summary>
        /// The timeout is ignored, and the model counts as loaded at once; the script host waits up
        /// to the timeout and returns whether the model has loaded.
        /// </summary>
        public bool Request(int timeout) { Request(); return true; }
        /// <summary>
        /// This does nothing in the stub, so the model stays in LoadedModels; in the game, it lets
        /// the model be released.
        /// </summary>
        public void MarkAsNoLongerNeeded() { }
        /// <summary>The model's bounding size; every model here is a 2 x 5 x 2 box.</summary>
        public Vector3 GetDimensions() => new Vector3(2, 5, 2);
        public override string ToString()
        {
            if (_name != null) return _name;
            foreach (var t in new[] { typeof(PedHash), typeof(VehicleHash), typeof(WeaponHash) })
                foreach (var v in Enum.GetValues(t)) if (Convert.ToInt64(v) == Hash || Convert.ToInt64(v) == (uint)Hash) return v.ToString();
            return Hash.ToString();
        }
    }

    public static class Game
    {
        public static Player Player => World.ThePlayer;
        public static int GameTime => World.Time;
        public static int MaxWantedLevel { get; set; } = 5;
        public static bool ThermalVision { get => _thermal; set { _thermal = value; GameOutput.Line("thermal vision " + (value ? "on" : "off")); } }
        static bool _thermal;
        /// <summary>
        /// The duration is ignored, and the fade is only printed; the game fades the screen over
        /// that many milliseconds.
        /// </summary>
        public static void FadeScreenIn(int ms) => GameOutput.Line("screen fades in");
        public static void FadeScreenOut(int ms) => GameOutput.Line("screen fades out");
        /// <summary>
        /// The control group is ignored in this stub; in the game, the group picks which set of
        /// controls is read.
        /// </summary>
        public static bool IsControlPressed(int group, Control control) => World.Pressed.Contains(control);
        public static bool IsControlJustPressed(int group, Control control) => World.Pressed.Contains(control) && !World.PressedBefore.Contains(control);

        /// <summary>The game's name hash (one-at-a-time, lower case), as GET_HASH_KEY gives.</summary>
        public static int GenerateHash(string s)
        {
            uint h = 0;
            foreach (char c in s.ToLowerInvariant()) { h += c; h += h << 10; h ^= h >> 6; }
            h += h << 3; h ^= h >> 11; h += h << 15;
            return unchecked((int)h);
        }
    }

    public static class UI
    {
        public static void Notify(string message) => GameOutput.Line("notification: " + message);
        /// <summary>
        /// The blinking flag is ignored in this stub.
        /// </summary>
        public static void Notify(string message, bool blinking) => Notify(message);
        public static void ShowSubtitle(string message) => GameOutput.Line("subtitle: " + message);
        /// <summary>
        /// The duration is ignored in this stub; the game shows the subtitle for that many
        /// milliseconds.
        /// </summary>
        public static void ShowSubtitle(string message, int duration) => ShowSubtitle(message);
    }

    public sealed class Player
    {
        /// <summary>
        /// Every player starts here with a fixed 50000; in the game, money is the character's own
        /// balance.
        /// </summary>
        int _money = 50000, _wanted;
        internal Player(Ped ped) { Character = ped; }
        public Ped Character { get; internal set; }
        public int Money { get => _money; set { GameOutput.Line($"money: {_money} -> {value}"); _money = value; } }
        public int WantedLevel
        {
            get => _wanted;
            set { int v = System.Math.Max(0, System.Math.Min(value, Game.MaxWantedLevel)); if (v != _wanted) GameOutput.Line($"wanted level: {_wanted} -> {v}"); _wanted = v; }
        }
        public bool CanControlCharacter { get; set; } = true;
        public bool IgnoredByPolice { get; set; }
        public bool IgnoredByEveryone { get; set; }
        public bool IsInvincible { get; set; }
        public bool IsDead => Character.IsDead;
        public bool IsAlive => !IsDead;
        public Vehicle LastVehicle => Character.LastVehicle;
        /// <summary>
        /// Both values are fixed at true here; the game answers from the player's current state.
        /// </summary>
        public bool IsPlaying => true;
        public bool CanStartMission => true;
    }

    public abstract class Entity
    {
        static int _next = 1;
        Vector3 _pos;
        int _health;
        protected Entity(Model model, Vector3 pos, int health)
        {
            Handle = _next++; Model = model; _pos = pos; _health = health; MaxHealth = health;
            World.All.Add(this);
            GameOutput.Line($"created {Describe()} at {pos}");
        }
        public int Handle { get; }
        public Model Model { get; }
        public int MaxHealth { get; }
        /// <summary>The entity this one is attached to (a trailer to its truck, a prop to a hand); it moves with it.</summary>
        internal Entity AttachedTo;
        /// <summary>
        /// An attached entity sits exactly at its parent's position here, because the attach
        /// offsets and bone are not kept; in the game, those offsets place it relative to the
        /// parent.
        /// </summary>
        public virtual Vector3 Position { get => AttachedTo != null && AttachedTo.Exists() ? AttachedTo.Position : _pos; set => _pos = value; }
        public float Heading { get; set; }
        public int Health
        {
            get => _health;
            set { bool was = IsDead; _health = value; if (!was && IsDead) GameOutput.Line($"{Describe()} is dead"); }
        }
        public Vector3 ForwardVector
        {
            get { double r = Heading * System.Math.PI / 180; return new Vector3((float)-System.Math.Sin(r), (float)System.Math.Cos(r), 0); }
        }
        /// <summary>
        /// The height is fixed at 1 in this stub; the game measures it from the ground below the
        /// entity.
        /// </summary>
        public float HeightAboveGround => 1f;
        public bool IsDead => _health <= 0;
        public bool IsAlive => !IsDead;
        public bool IsInWater { get; set; }
        public bool IsVisible { get; set; } = true;
        public int Alpha { get; set; } = 255;
        public bool IsInvincible { get; set; }
        public bool IsPersistent { get; set; }
        public bool FreezePosition { get; set; }
        public bool HasCollision { get; set; } = true;
        public bool IsCollisionProof { get; set; }
        public bool IsMeleeProof { get; set; }
        /// <summary>The entity's blip; one that does not exist when it has none.</summary>
        public Blip CurrentBlip => World.Blips.LastOrDefault(b => b.Entity == this) ?? new Blip(this);
        public Blip AddBlip() => new Blip(Position, this);
        public virtual bool Exists() => World.All.Contains(this);
        public virtual void Delete()
        {
            if (!World.All.Remove(this)) return;
            foreach (var b in World.Blips.Where(b => b.Entity == this).ToList()) b.Remove();
            GameOutput.Line("deleted " + Describe());
        }
        public void MarkAsNoLongerNeeded() => IsPersistent = false;
        public bool IsAttached() => AttachedTo != null && AttachedTo.Exists();
        public Vector3 GetOffsetInWorldCoords(Vector3 offset)
        {
            double r = Heading * System.Math.PI / 180;
            float c = (float)System.Math.Cos(r), s = (float)System.Math.Sin(r);
            return Position + new Vector3(offset.X * c - offset.Y * s, offset.X * s + offset.Y * c, offset.Z);
        }
        public virtual string Describe() => $"{GetType().Name.ToLowerInvariant()} #{Handle} {Model}";
    }

    public sealed class Prop : Entity
    {
        internal Prop(Model m, Vector3 p) : base(m, p, 1000) { }
    }

    public sealed class Ped : Entity
    {
        internal Ped(Model m, Vector3 p) : base(m, p, 200) { Task = new Tasks(this); Weapons = new WeaponCollection(this); }
        Vehicle _inVehicle, _lastVehicle;
        internal Vehicle InVehicle { get => _inVehicle; set { _inVehicle = value; if (value != null) _lastVehicle = value; } }
        /// <summary>The vehicle this ped sat in last, while it exists.</summary>
        public Vehicle LastVehicle => _lastVehicle != null && _lastVehicle.Exists() ? _lastVehicle : null;
        /// <summary>The task this ped was given last.</summary>
        public string LastTask { get; internal set; }
        internal readonly Dictionary<int, int[]> Components = new Dictionary<int, int[]>();
        internal readonly Dictionary<int, int> Props = new Dictionary<int, int>();
        internal int[] Component(int slot) => Components.TryGetValue(slot, out var c) ? c : new[] { 0, 0, 0 };
        public override Vector3 Position
        {
            get => InVehicle != null && InVehicle.Exists() ? InVehicle.Position : base.Position;
            set { if (InVehicle != null) InVehicle.Position = value; base.Position = value; }
        }
        public Tasks Task { get; }
        public WeaponCollection Weapons { get; }
        public int Armor { get; set; }
        public bool AlwaysKeepTask { get; set; }
        public bool BlockPermanentEvents { get; set; }
        public bool CanBeTargetted { get; set; } = true;
        public bool CanRagdoll { get; set; } = true;
        public Vehicle CurrentVehicle => InVehicle != null && InVehicle.Exists() ? InVehicle : null;
        public bool IsInVehicle() => CurrentVehicle != null;
        public bool IsInVehicle(Vehicle v) => v != null && CurrentVehicle == v;
        public bool IsOnFoot => !IsInVehicle();
        public bool IsSwimming => IsInWater;
        /// <summary>
        /// Cover is never used in this stub, so this is always false.
        /// </summary>
        public bool IsInCover() => false;
        /// <summary>The seat this ped sits in, while in a vehicle.</summary>
        public VehicleSeat SeatIndex { get; internal set; }
        public void SetIntoVehicle(Vehicle v, VehicleSeat seat)
        {
            // Taking the driver's seat of a driven vehicle pulls its driver out.
            var driver = seat == VehicleSeat.Driver ? v.Driver : null;
            if (driver != null && driver != this) driver.InVehicle = null;
            InVehicle = v; SeatIndex = seat;
            GameOutput.Line($"{Describe()} gets into {v.Describe()} ({seat})");
        }
        public void Kill() => Health = 0;
        public void SetDefaultClothes() { Components.Clear(); Props.Clear(); }
        /// <summary>
        /// The bone id itself is returned as the index; the game looks up the ped's own index for
        /// that bone.
        /// </summary>
        public int GetBoneIndex(Bone bone) => (int)bone;
        public override void Delete()
        {
            if (this == Game.Player.Character) return;
            base.Delete();
        }
    }

    public sealed class Vehicle : Entity
    {
        internal Vehicle(Model m, Vector3 p) : base(m, p, 1000) { }
        readonly HashSet<VehicleDoor> _open = new HashSet<VehicleDoor>();
        readonly HashSet<VehicleNeonLight> _neon = new HashSet<VehicleNeonLight>();
        public Ped CreatePedOnSeat(VehicleSeat seat, Model model) { var p = new Ped(model, Position); p.SetIntoVehicle(this, seat); return p; }
        /// <summary>Who sits in the driver's seat, if anyone.</summary>
        public Ped Driver => World.All.OfType<Ped>().FirstOrDefault(p => p.CurrentVehicle == this && p.SeatIndex == VehicleSeat.Driver);
        public bool IsDoorOpen(VehicleDoor door) => _open.Contains(door);
        public void OpenDoor(VehicleDoor door, bool loose, bool instantly) { if (_open.Add(door)) GameOutput.Line($"{Describe()}: {door} open"); }
        public void CloseDoor(VehicleDoor door, bool instantly) { if (_open.Remove(door)) GameOutput.Line($"{Describe()}: {door} closed"); }
        public bool IsNeonLightsOn(VehicleNeonLight light) => _neon.Contains(light);
        public void SetNeonLightsOn(VehicleNeonLight light, bool on) { if (on ? _neon.Add(light) : _neon.Remove(light)) GameOutput.Line($"{Describe()}: neon {light} {(on ? "on" : "off")}"); }
        public bool IsDriveable => !IsDead;
        /// <summary>
        /// Both calls do nothing here, so the vehicle stays where it was created; in the game, they
        /// move it onto the ground or onto the nearest street.
        /// </summary>
        public void PlaceOnGround() { }
        public void PlaceOnNextStreet() { }
        public void Repair() { Health = MaxHealth; GameOutput.Line(Describe() + " repaired"); }
        public void Wash() => GameOutput.Line(Describe() + " washed");
        public bool EngineRunning { get => _engine; set { if (_engine != value) GameOutput.Line($"{Describe()}: engine {(value ? "on" : "off")}"); _engine = value; } }
        bool _engine;
        public bool HasAlarm { get; set; }
        public bool IsRadioEnabled { get => _radio; set { if (_radio != value) GameOutput.Line($"{Describe()}: radio {(value ? "on" : "off")}"); _radio = value; } }
        bool _radio = true;
        public bool LightsOn { get => _lights; set { if (_lights != value) GameOutput.Line($"{Describe()}: lights {(value ? "on" : "off")}"); _lights = value; } }
        bool _lights;
        public bool NeedsToBeHotwired { get; set; }
        public float Speed { get; set; }
        public VehicleColor PrimaryColor { get; set; }
        public VehicleLockStatus LockStatus { get; set; } = VehicleLockStatus.Unlocked;
    }

    public sealed class Blip
    {
        static int _next = 1;
        readonly Vector3 _pos;
        internal Blip(Vector3 pos, Entity entity)
        {
            Handle = _next++; _pos = pos; Entity = entity;
            World.Blips.Add(this);
            GameOutput.Line($"blip #{Handle} added " + (entity != null ? "on " + entity.Describe() : "at " + pos));
        }
        internal Blip(Entity none) { Entity = none; }
        public Entity Entity { get; }
        public Vector3 Position => Entity != null ? Entity.Position : _pos;
        public int Handle { get; }
        public BlipColor Color { get; set; }
        public BlipSprite Sprite { get; set; }
        public float Scale { get; set; }
        public bool IsShortRange { get; set; }
        public bool ShowRoute { get; set; }
        public string Name { get; set; }
        public int Alpha { get; set; } = 255;
        public bool Exists() => World.Blips.Contains(this);
        public void Remove() { if (World.Blips.Remove(this)) GameOutput.Line($"blip #{Handle} removed"); }
    }

    public sealed class Pickup
    {
        internal Pickup(PickupType type, Vector3 pos, Model model, int value)
        {
            Type = type; Position = pos; Value = value; World.Pickups.Add(this);
            GameOutput.Line($"created pickup {type} at {pos}");
        }
        public PickupType Type { get; }
        public int Value { get; }
        public Vector3 Position { get; }
        public bool ObjectExists() => World.Pickups.Contains(this);
        public void Delete() => World.Pickups.Remove(this);
    }

    public sealed class Weapon
    {
        internal Weapon(WeaponHash hash) { Hash = hash; }
        public WeaponHash Hash { get; }
    }

    public sealed class WeaponCollection
    {
        readonly Ped _owner;
        readonly HashSet<WeaponHash> _have = new HashSet<WeaponHash> { WeaponHash.Unarmed };
        internal WeaponCollection(Ped owner) { _owner = owner; Current = new Weapon(WeaponHash.Unarmed); }
        public Weapon Current { get; private set; }
        /// <summary>
        /// Ammo and the loaded flag are ignored, and no ammo count is kept; in the game, the ped
        /// gets that much ammo.
        /// </summary>
        public void Give(WeaponHash hash, int ammo, bool equipNow, bool isAmmoLoaded)
        {
            _have.Add(hash);
            if (equipNow) Current = new Weapon(hash);
        }
        public bool Select(WeaponHash hash) { if (!_have.Contains(hash)) return false; Current = new Weapon(hash); return true; }
        public bool HasWeapon(WeaponHash hash) => _have.Contains(hash);
        public void RemoveAll() { _have.Clear(); _have.Add(WeaponHash.Unarmed); Current = new Weapon(WeaponHash.Unarmed); }
    }

    public class Tasks
    {
        readonly Ped _ped;
        readonly TaskSequence _seq;
        internal Tasks(Ped ped) { _ped = ped; }
        internal Tasks(TaskSequence seq) { _seq = seq; }
        /// <summary>The task the ped was last given (its kind and target), as the world would carry it out.</summary>
        void Give(string what, Action act = null)
        {
            if (_seq != null) { _seq.Steps.Add(what); _seq.Actions.Add(act); return; }
            _ped.LastTask = what;
            GameOutput.Line($"{_ped.Describe()}: task {what}");
            act?.Invoke();
        }
        public void PlayAnimation(string dict, string name, float blendIn, int duration, bool loop, float rate) => Give("play animation " + dict + " " + name);
        public void StartScenario(string name) => Give("scenario " + name);
        public void ClearAllImmediately() => Give("clear");
        public void AimAt(Entity target, int duration) => Give("aim at " + target?.Describe());
        public void Cower(int duration) => Give("cower");
        /// <summary>
        /// The ped is not moved, because this task is only recorded and printed; in the game, the
        /// ped walks or runs to the point.
        /// </summary>
        public void GoTo(Vector3 pos) => Give("go to " + pos);
        public void RunTo(Vector3 pos) => Give("run to " + pos);
        public void ShootAt(Ped target) => Give("shoot at " + target?.Describe());
        public void WanderAround() => Give("wander");
        public void WanderAround(Vector3 pos, float radius) => Give("wander around " + pos);
        // Getting in and out of a vehicle is done at once.
        public void LeaveVehicle() => Give("leave vehicle", () => _ped.InVehicle = null);
        public void LeaveVehicle(Vehicle v, bool closeDoor) => LeaveVehicle();
        public void EnterVehicle(Vehicle v, VehicleSeat seat) => Give("enter " + v?.Describe(), () => { if (v != null && v.Exists()) { _ped.InVehicle = v; _ped.SeatIndex = seat; } });
        /// <summary>
        /// The timeout is ignored here; the ped is seated at once.
        /// </summary>
        public void EnterVehicle(Vehicle v, VehicleSeat seat, int timeout) => EnterVehicle(v, seat);
        public void PerformSequence(TaskSequence seq)
        {
            foreach (var (what, act) in seq.Steps.Zip(seq.Actions, (w, a) => (w, a))) Give(what, act);
        }
    }

    public sealed class TaskSequence
    {
        internal readonly List<string> Steps = new List<string>();
        internal readonly List<Action> Actions = new List<Action>();
        public TaskSequence() { AddTask = new Tasks(this); }
        public Tasks AddTask { get; }
        public void Close() { }
    }

    public static class World
    {
        internal static readonly List<Entity> All = new List<Entity>();
        internal static readonly List<Blip> Blips = new List<Blip>();
        internal static readonly List<Pickup> Pickups = new List<Pickup>();
        internal static readonly HashSet<int> LoadedModels = new HashSet<int>();
        internal static HashSet<Control> Pressed = new HashSet<Control>(), PressedBefore = new HashSet<Control>();
        internal static int Time;
        internal static Player ThePlayer;
        internal static bool Blackout;

        public static Ped CreatePed(Model model, Vector3 pos, float heading = 0) => new Ped(model, pos) { Heading = heading };
        /// <summary>
        /// This stub always uses the same model; the game picks a random ped model.
        /// </summary>
        public static Ped CreateRandomPed(Vector3 pos) => new Ped(new Model("a_m_y_stbla_01"), pos);
        public static Vehicle CreateVehicle(Model model, Vector3 pos, float heading = 0) => new Vehicle(model, pos) { Heading = heading };
        public static Prop CreateProp(Model model, Vector3 pos, bool dynamic, bool placeOnGround) => new Prop(model, pos);
        public static Blip CreateBlip(Vector3 pos) => new Blip(pos, null);
        public static Pickup CreatePickup(PickupType type, Vector3 pos, Model model, int value) => new Pickup(type, pos, model, value);
        public static Ped[] GetNearbyPeds(Vector3 pos, float radius) => All.OfType<Ped>().Where(p => p.Position.DistanceTo(pos) <= radius).ToArray();
        public static Vehicle[] GetNearbyVehicles(Vector3 pos, float radius) => All.OfType<Vehicle>().Where(v => v.Position.DistanceTo(pos) <= radius).ToArray();
        /// <summary>The world keeps no street map: a place is named by its grid square.</summary>
        public static string GetStreetName(Vector3 pos) => $"Block {(int)pos.X / 100},{(int)pos.Y / 100}";
        public static void SetBlackout(bool on) { Blackout = on; GameOutput.Line("blackout " + (on ? "on" : "off")); }
        public static void DrawMarker(MarkerType type, Vector3 pos, Vector3 dir, Vector3 rot, Vector3 scale, Color color) => GameOutput.Line($"marker {type} at {pos}");
        public static void DrawMarker(MarkerType type, Vector3 pos, Vector3 dir, Vector3 rot, Vector3 scale, Color color, bool bobUpAndDown, bool faceCamera, int unk, bool rotate, string textueDict, string textureName, bool drawOnEnt)
            => DrawMarker(type, pos, dir, rot, scale, color);
    }
}

namespace GTA.NaturalMotion
{
    internal static class Messages { }
}
