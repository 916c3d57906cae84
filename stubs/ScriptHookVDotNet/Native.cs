// Stand-in for the script host's GTA.Native (Function.Call, InputArgument, Hash): each native a script calls is
// carried out on the in-memory game world where it changes or reads it, and printed by its name.
using System;
using System.Collections.Generic;
using System.Linq;
using GTA.Math;
using ScriptHost;

namespace GTA.Native
{
    public enum Hash : ulong
    {
        PLAY_SOUND_FRONTEND = 0x67C540AA08E4A6F5,
        DISABLE_CONTROL_ACTION = 0xFE99B66D079CF6BC,
        SET_PED_COMPONENT_VARIATION = 0x262B14F48D29DE80,
        GET_PED_DRAWABLE_VARIATION = 0x67F3780DD425D4FC,
        GET_PED_PALETTE_VARIATION = 0xE3DD5F2A84B42281,
        GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS = 0x1899F328B0E12848,
        GET_HASH_KEY = 0xD24D37CC275948CC,
        SET_PED_PROP_INDEX = 0x93376B65A266EB5F,
        GET_PED_PROP_INDEX = 0x898CC20EA75BACD8,
        CLEAR_ALL_PED_PROPS = 0xCD8A7537A9B52F06,
        SET_PED_RELATIONSHIP_GROUP_HASH = 0xC80A74AC829DDD92,
        CREATE_SYNCHRONIZED_SCENE = 0x8C18E0F9080ADD73,
        GET_SYNCHRONIZED_SCENE_PHASE = 0xE4A310B1D7FA73CC,
        TASK_SYNCHRONIZED_SCENE = 0xEEA929141F699854,
        PLAY_SYNCHRONIZED_ENTITY_ANIM = 0xC77720A12FE14A86,
        FORCE_ENTITY_AI_AND_ANIMATION_UPDATE = 0x40FDEDB72F8293B2,
        TAKE_OWNERSHIP_OF_SYNCHRONIZED_SCENE = 0xCD9CC7E200A52A6F,
        HAS_ANIM_EVENT_FIRED = 0xEAF4CD9EA3E7E922,
        ADD_BLIP_FOR_RADIUS = 1, ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, ADD_WEAPON_COMPONENT_TO_PED, ATTACH_ENTITY_TO_ENTITY,
        ATTACH_VEHICLE_TO_TRAILER, BEGIN_TEXT_COMMAND_DISPLAY_HELP, CANCEL_MUSIC_EVENT,
        END_TEXT_COMMAND_DISPLAY_HELP, GET_CLOSEST_OBJECT_OF_TYPE, GET_SOUND_ID,
        HAS_ANIM_DICT_LOADED, IS_CUTSCENE_PLAYING,
        IS_PLAYER_FREE_AIMING_AT_ENTITY, IS_VEHICLE_DRIVEABLE, NETWORK_ADD_ENTITY_TO_SYNCHRONISED_SCENE,
        NETWORK_ADD_PED_TO_SYNCHRONISED_SCENE, NETWORK_CREATE_SYNCHRONISED_SCENE, NETWORK_GET_SYNCHRONISED_SCENE_PHASE,
        NETWORK_START_SYNCHRONISED_SCENE, NETWORK_STOP_SYNCHRONISED_SCENE, PLAY_SOUND_FROM_COORD,
        PREPARE_MUSIC_EVENT, REGISTER_ENTITY_FOR_CUTSCENE, RELEASE_SOUND_ID, REMOVE_IPL, REQUEST_AMBIENT_AUDIO_BANK,
        REQUEST_ANIM_DICT, REQUEST_CUTSCENE, REQUEST_IPL, REQUEST_SCRIPT_AUDIO_BANK, SET_DRIVER_ABILITY, SET_ENTITY_ALPHA,
        SET_ENTITY_AS_MISSION_ENTITY, SET_ENTITY_COLLISION, SET_FACIAL_IDLE_ANIM_OVERRIDE, SET_NIGHTVISION, SET_PED_ARMOUR,
        SET_PED_COMBAT_ABILITY, SET_PED_HEARING_RANGE, SET_PED_KEEP_TASK, SET_PED_SEEING_RANGE, START_CUTSCENE,
        START_CUTSCENE_AT_COORDS, STOP_SOUND, TASK_PLANE_MISSION, TASK_REACT_AND_FLEE_PED,
        TASK_VEHICLE_DRIVE_WANDER, TASK_VEHICLE_FOLLOW, TRIGGER_MUSIC_EVENT, _DRAW_NOTIFICATION,
        _SET_NOTIFICATION_MESSAGE_CLAN_TAG_2, _SET_NOTIFICATION_TEXT_ENTRY,
    }

    public class InputArgument
    {
        public object Value { get; }
        public InputArgument(object value) { Value = value; }
        public static implicit operator InputArgument(int v) => new InputArgument(v);
        public static implicit operator InputArgument(uint v) => new InputArgument((int)v);
        public static implicit operator InputArgument(float v) => new InputArgument(v);
        public static implicit operator InputArgument(double v) => new InputArgument((float)v);
        public static implicit operator InputArgument(bool v) => new InputArgument(v);
        public static implicit operator InputArgument(string v) => new InputArgument(v);
        public static implicit operator InputArgument(Entity v) => new InputArgument(v);
        public static implicit operator InputArgument(Model v) => new InputArgument(v.Hash);
        public static implicit operator InputArgument(Player v) => new InputArgument(v);
        public override string ToString() => Value is string s ? "\"" + s + "\"" : Value is Entity e ? e.Describe() : Value is null ? "null" : Value.ToString();
    }

    public static class Function
    {
        public static void Call(Hash hash, params InputArgument[] args) => Natives.Run(hash, args);

        public static T Call<T>(Hash hash, params InputArgument[] args)
        {
            object r = Natives.Run(hash, args);
            if (r == null) return default(T);
            if (r is T t) return t;
            return (T)Convert.ChangeType(r, typeof(T));
        }
    }

    /// <summary>What each native does to the in-memory world.</summary>
    static class Natives
    {
        const ulong GET_PED_TEXTURE_VARIATION = 0x04A355E041E004E6;
        // Three of the natives a repossession prices a car by, named as the script names them: whether the player
        // drives the vehicle, its speed, and its body health.
        const ulong VEHICLE_DRIVEN_BY_PLAYER = 0x678B9BB8C3F58FEB, VEHICLE_SPEED = 0x8F17BC8BA08DA62B, VEHICLE_BODY_HEALTH = 0xC45D23BAF168AAB8;
        static readonly HashSet<string> Loaded = new HashSet<string>();
        static string _text = "";
        static int _soundId, _sceneId;
        static readonly Dictionary<int, int> SceneStart = new Dictionary<int, int>();

        static float F(InputArgument a) => Convert.ToSingle(a.Value);
        static int I(InputArgument a) => a.Value is Entity e ? e.Handle : Convert.ToInt32(a.Value);
        static T E<T>(InputArgument a) where T : Entity => a.Value as T ?? World.All.OfType<T>().FirstOrDefault(x => x.Handle == I(a));

        public static string Name(Hash h) => Enum.IsDefined(typeof(Hash), h) ? h.ToString() : "0x" + ((ulong)h).ToString("X16");

        public static object Run(Hash hash, InputArgument[] a)
        {
            GameOutput.Line("native " + Name(hash) + "(" + string.Join(", ", a.Select(x => x.ToString())) + ")");
            switch ((ulong)hash)
            {
                case (ulong)Hash.GET_HASH_KEY: return Game.GenerateHash((string)a[0].Value);
                // The dictionary counts as loaded as soon as it is requested; in the game it loads
                // over later frames, and HAS_ANIM_DICT_LOADED stays false until then.
                case (ulong)Hash.REQUEST_ANIM_DICT: Loaded.Add((string)a[0].Value); return null;
                case (ulong)Hash.HAS_ANIM_DICT_LOADED: return Loaded.Contains((string)a[0].Value);
                case (ulong)Hash.REQUEST_AMBIENT_AUDIO_BANK:
                // Audio banks are reported as loaded at once here; in the game these requests can
                // return false until the bank has loaded.
                case (ulong)Hash.REQUEST_SCRIPT_AUDIO_BANK: return true;
                case (ulong)Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS:
                    // No such entity: the offset is taken from the world's origin.
                    var off = new Vector3(F(a[1]), F(a[2]), F(a[3]));
                    return a[0].Value is float ? off : E<Entity>(a[0])?.GetOffsetInWorldCoords(off) ?? off;
                case (ulong)Hash.SET_PED_COMPONENT_VARIATION: E<Ped>(a[0]).Components[I(a[1])] = new[] { I(a[2]), I(a[3]), I(a[4]) }; return null;
                case (ulong)Hash.GET_PED_DRAWABLE_VARIATION: return E<Ped>(a[0]).Component(I(a[1]))[0];
                case GET_PED_TEXTURE_VARIATION: return E<Ped>(a[0]).Component(I(a[1]))[1];
                case (ulong)Hash.GET_PED_PALETTE_VARIATION: return E<Ped>(a[0]).Component(I(a[1]))[2];
                case (ulong)Hash.SET_PED_PROP_INDEX: E<Ped>(a[0]).Props[I(a[1])] = I(a[2]); return null;
                case (ulong)Hash.GET_PED_PROP_INDEX: return E<Ped>(a[0]).Props.TryGetValue(I(a[1]), out var p) ? p : -1;
                case (ulong)Hash.CLEAR_ALL_PED_PROPS: E<Ped>(a[0]).Props.Clear(); return null;
                case (ulong)Hash.SET_PED_ARMOUR: E<Ped>(a[0]).Armor = I(a[1]); return null;
                case (ulong)Hash.SET_ENTITY_ALPHA: E<Entity>(a[0]).Alpha = I(a[1]); return null;
                case (ulong)Hash.IS_VEHICLE_DRIVEABLE: return E<Vehicle>(a[0])?.IsDriveable ?? false;
                case VEHICLE_DRIVEN_BY_PLAYER: return E<Vehicle>(a[0]) is Vehicle v && v.Driver == Game.Player.Character;
                case VEHICLE_SPEED: return E<Vehicle>(a[0])?.Speed ?? 0f;
                case VEHICLE_BODY_HEALTH: return (float)(E<Vehicle>(a[0])?.Health ?? 0);
                // The radius argument is ignored in this stub; in the game it sets the size of the
                // circle the blip draws.
                case (ulong)Hash.ADD_BLIP_FOR_RADIUS: return new Blip(new Vector3(F(a[0]), F(a[1]), F(a[2])), null);
                case (ulong)Hash.GET_CLOSEST_OBJECT_OF_TYPE:
                    var at = new Vector3(F(a[0]), F(a[1]), F(a[2]));
                    // Only props that scripts created are in the world here, so map objects are
                    // never found, unlike in the game.
                    return World.All.OfType<Prop>().Where(o => o.Model.Hash == I(a[4]) && o.Position.DistanceTo(at) <= F(a[3]))
                        .OrderBy(o => o.Position.DistanceTo(at)).FirstOrDefault();
                case (ulong)Hash.ATTACH_VEHICLE_TO_TRAILER: E<Entity>(a[1]).AttachedTo = E<Entity>(a[0]); return null;
                case (ulong)Hash.ATTACH_ENTITY_TO_ENTITY: E<Entity>(a[0]).AttachedTo = E<Entity>(a[1]); return null;
                case (ulong)Hash.GET_SOUND_ID: return ++_soundId;
                // No cutscene ever plays in this stub; in the game this returns true while one is
                // playing.
                case (ulong)Hash.IS_CUTSCENE_PLAYING: return false;
                case (ulong)Hash.CREATE_SYNCHRONIZED_SCENE:
                case (ulong)Hash.NETWORK_CREATE_SYNCHRONISED_SCENE: SceneStart[++_sceneId] = Game.GameTime; return _sceneId;
                case (ulong)Hash.NETWORK_START_SYNCHRONISED_SCENE: SceneStart[I(a[0])] = Game.GameTime; return null;
                case (ulong)Hash.GET_SYNCHRONIZED_SCENE_PHASE:
                case (ulong)Hash.NETWORK_GET_SYNCHRONISED_SCENE_PHASE:
                    // A scene's animation plays out over five seconds of game time.
                    return SceneStart.TryGetValue(I(a[0]), out var s) ? System.Math.Min(1f, (Game.GameTime - s) / 5000f) : 1f;
                case (ulong)Hash.HAS_ANIM_EVENT_FIRED:
                    // The grab animation hands over ten stacks: each tenth of the scene shows a stack,
                    // then releases it.
                    if (SceneStart.Count == 0) return false;
                    // The entity argument is ignored, and the scene created last is used. For
                    // example, 2.6 s after that scene began, the phase is 0.52, and 0.52 × 10 % 1
                    // = 0.2. That is below 0.5, so CASH_APPEAR has fired. In the game, the answer
                    // comes from the entity's own animation events.
                    float ph = System.Math.Min(1f, (Game.GameTime - SceneStart[_sceneId]) / 5000f) * 10 % 1;
                    return I(a[1]) == Game.GenerateHash("CASH_APPEAR") ? ph < 0.5f : I(a[1]) == Game.GenerateHash("RELEASE_CASH_DESTROY") && ph >= 0.5f;
                case (ulong)Hash.BEGIN_TEXT_COMMAND_DISPLAY_HELP:
                case (ulong)Hash._SET_NOTIFICATION_TEXT_ENTRY: _text = ""; return null;
                case (ulong)Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME: _text += (string)a[0].Value; return null;
                case (ulong)Hash.END_TEXT_COMMAND_DISPLAY_HELP: GameOutput.Line("help: " + _text); return null;
                case (ulong)Hash._SET_NOTIFICATION_MESSAGE_CLAN_TAG_2: _text = a[4].Value + ": " + _text; return null;
                case (ulong)Hash._DRAW_NOTIFICATION: UI.Notify(_text); return null;
            }
            // A native with no case here is only printed and gives null, so Function.Call<T> gives
            // default(T); in the game, every native runs and returns its own result.
            return null;
        }
    }
}
