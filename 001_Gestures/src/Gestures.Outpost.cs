/*
 * Fills a fixed location with an armed garrison. It clears the script's guard fields, loads a ped
 * model and a vehicle model, and spawns one vehicle and seventeen peds at hard-coded positions and
 * headings. It then gives each ped a map blip and a weapon and puts it in a relationship group.
 * All the work is in one method of the partial Gestures script, which writes to the shared fields
 * g1 through g30 that other parts of the class can read. The ped model must be loaded before any
 * spawn call, so the method blocks with Script.Wait until it is.
 */
using System.Drawing;
using System.Runtime.CompilerServices;
using GTA;
using GTA.Math;
using GTA.Native;
using NativeUI;
using NAudio;
using NAudio.Wave;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Runs in a fixed order: clear the fields, load the models, spawn, then configure. Each
        /// blip, weapon and group call dereferences a guard assigned earlier in this method, so
        /// spawning must come first.
        /// </summary>
        void guards()
        {
            // Only drops the script's references to guards from any earlier call. Nothing here
            // deletes peds already in the world, so calling this twice leaves the first set
            // standing and untracked. Fields g18 through g30 are cleared but not assigned again in
            // this method.
            g1 = null; g2 = null; g3 = null; g4 = null; g5 = null;
            g6 = null; g7 = null; g8 = null; g9 = null; g10 = null;
            g11 = null; g12 = null; g13 = null; g14 = null; g14 = null;
            g15 = null; g16 = null; g17 = null; g18 = null; g19 = null;
            g20 = null; g21 = null; g22 = null; g23 = null; g24 = null;
            g25 = null; g26 = null; g27 = null; g28 = null; g29 = null;
            g30 = null;

            // The ped model is kept as a plain hash so each Model built from it refers to the same
            // model.
            int soldier = 788443093;
            new Model(soldier).Request();
            // Polls every 50 ms and yields to the game between checks so the model can stream in
            // before any ped is created. If the model never loads, this loop does not exit.
            while (!new Model(soldier).IsLoaded) { Script.Wait(50); }
            var model = new Model(soldier);
            // The model is already loaded by this point, so this timed request returns without
            // waiting the full 10000 ms.
            model.Request(10000);
            // The vehicle model is requested with up to a 10-second wait, and its result is not
            // checked before the vehicle is spawned.
            var terror = new Model(121658888);
            terror.Request(10000);
            // The vehicle is not stored in a field, so no other method can reach it through this
            // script.
            World.CreateVehicle(new Model(121658888), new Vector3(3617.7617f, 3732.8298f, 28.5907f), 145.4741f);
            // Each guard gets its own position and heading in degrees. Negative headings such as
            // -14.39966 are passed through as they are.
            g1 = World.CreatePed(new Model(soldier), new Vector3(3614.981f, 3735.992f, 28.6901f), -14.39966f);
            g2 = World.CreatePed(new Model(soldier), new Vector3(3612.98f, 3719.605f, 29.68941f), -15.41499f);
            g3 = World.CreatePed(new Model(soldier), new Vector3(3599.273f, 3703.907f, 29.68941f), -74.99197f);
            g4 = World.CreatePed(new Model(soldier), new Vector3(3611.439f, 3726.048f, 29.68941f), -72.14227f);
            g5 = World.CreatePed(new Model(soldier), new Vector3(3600.141f, 3717.49f, 29.68941f), 160.43f);
            g6 = World.CreatePed(new Model(soldier), new Vector3(3593.604f, 3719.705f, 29.68941f), -11.44459f);
            g7 = World.CreatePed(new Model(soldier), new Vector3(3587.233f, 3695.87f, 28.82139f), 50.72005f);
            g8 = World.CreatePed(new Model(soldier), new Vector3(3599.443f, 3692.016f, 28.82139f), 20.15459f);
            g9 = World.CreatePed(new Model(soldier), new Vector3(3589.292f, 3679.791f, 27.6215f), -24.2366f);
            g10 = World.CreatePed(new Model(soldier), new Vector3(3580.749f, 3693.751f, 27.12184f), -154.3372f);
            g11 = World.CreatePed(new Model(soldier), new Vector3(3565.402f, 3692.476f, 28.12169f), -47.2976f);
            g12 = World.CreatePed(new Model(soldier), new Vector3(3557.777f, 3678.575f, 28.12188f), 40.11805f);
            g13 = World.CreatePed(new Model(soldier), new Vector3(3553.841f, 3668.99f, 28.12188f), -7.262171f);
            g14 = World.CreatePed(new Model(soldier), new Vector3(3548.9f, 3650.403f, 28.12188f), -5.352198f);
            g15 = World.CreatePed(new Model(soldier), new Vector3(3528.567f, 3650.335f, 27.52156f), -101.9994f);
            g16 = World.CreatePed(new Model(soldier), new Vector3(3524.928f, 3687.276f, 20.99179f), 133.9887f);
            g17 = World.CreatePed(new Model(soldier), new Vector3(3591.933f, 3707.604f, 29.68941f), 13.37666f);
            // Each of the seventeen guards gets the same blip setup: red, half size, and short
            // range, so the marker shows on the radar only when the player is nearby.
            g1.AddBlip();
            g1.CurrentBlip.Color = BlipColor.Red;
            g1.CurrentBlip.Scale = 0.5f;
            g1.CurrentBlip.IsShortRange = true;
            g2.AddBlip();
            g2.CurrentBlip.Color = BlipColor.Red;
            g2.CurrentBlip.Scale = 0.5f;
            g2.CurrentBlip.IsShortRange = true;
            g3.AddBlip();
            g3.CurrentBlip.Color = BlipColor.Red;
            g3.CurrentBlip.Scale = 0.5f;
            g3.CurrentBlip.IsShortRange = true;
            g4.AddBlip();
            g4.CurrentBlip.Color = BlipColor.Red;
            g4.CurrentBlip.Scale = 0.5f;
            g4.CurrentBlip.IsShortRange = true;
            g5.AddBlip();
            g5.CurrentBlip.Color = BlipColor.Red;
            g5.CurrentBlip.Scale = 0.5f;
            g5.CurrentBlip.IsShortRange = true;
            g6.AddBlip();
            g6.CurrentBlip.Color = BlipColor.Red;
            g6.CurrentBlip.Scale = 0.5f;
            g6.CurrentBlip.IsShortRange = true;
            g7.AddBlip();
            g7.CurrentBlip.Color = BlipColor.Red;
            g7.CurrentBlip.Scale = 0.5f;
            g7.CurrentBlip.IsShortRange = true;
            g8.AddBlip();
            g8.CurrentBlip.Color = BlipColor.Red;
            g8.CurrentBlip.Scale = 0.5f;
            g8.CurrentBlip.IsShortRange = true;
            g9.AddBlip();
            g9.CurrentBlip.Color = BlipColor.Red;
            g9.CurrentBlip.Scale = 0.5f;
            g9.CurrentBlip.IsShortRange = true;
            g10.AddBlip();
            g10.CurrentBlip.Color = BlipColor.Red;
            g10.CurrentBlip.Scale = 0.5f;
            g10.CurrentBlip.IsShortRange = true;
            g11.AddBlip();
            g11.CurrentBlip.Color = BlipColor.Red;
            g11.CurrentBlip.Scale = 0.5f;
            g11.CurrentBlip.IsShortRange = true;
            g12.AddBlip();
            g12.CurrentBlip.Color = BlipColor.Red;
            g12.CurrentBlip.Scale = 0.5f;
            g12.CurrentBlip.IsShortRange = true;
            g13.AddBlip();
            g13.CurrentBlip.Color = BlipColor.Red;
            g13.CurrentBlip.Scale = 0.5f;
            g13.CurrentBlip.IsShortRange = true;
            g14.AddBlip();
            g14.CurrentBlip.Color = BlipColor.Red;
            g14.CurrentBlip.Scale = 0.5f;
            g14.CurrentBlip.IsShortRange = true;
            g15.AddBlip();
            g15.CurrentBlip.Color = BlipColor.Red;
            g15.CurrentBlip.Scale = 0.5f;
            g15.CurrentBlip.IsShortRange = true;
            g16.AddBlip();
            g16.CurrentBlip.Color = BlipColor.Red;
            g16.CurrentBlip.Scale = 0.5f;
            g16.CurrentBlip.IsShortRange = true;
            g17.AddBlip();
            g17.CurrentBlip.Color = BlipColor.Red;
            g17.CurrentBlip.Scale = 0.5f;
            g17.CurrentBlip.IsShortRange = true;
            // With both flags true, the weapon is equipped at once and loaded. Guards g1 to g9 get
            // the carbine, and g10 to g17 get the pump shotgun, each with 9999 rounds.
            g1.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
            g2.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
            g3.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
            g4.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
            g5.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
            g6.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
            g7.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
            g8.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
            g9.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
            g10.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
            g11.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
            g12.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
            g13.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
            g14.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
            g15.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
            g16.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
            g17.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
            // Converts the group name to the hash that the relationship native expects. How peds
            // in this group treat the player comes from the group's relationships in the game,
            // because this method sets no relationship between groups.
            int HASH_PLAYER = Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");
            // Each spawned guard joins the same group. A guard skipped here would keep its default
            // group and would not share the behaviour of the others.
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g1, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g2, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g3, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g4, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g5, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g6, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g7, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g8, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g9, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g10, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g11, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g12, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g13, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g14, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g15, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g16, HASH_PLAYER);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g17, HASH_PLAYER);
        }
    }
}
