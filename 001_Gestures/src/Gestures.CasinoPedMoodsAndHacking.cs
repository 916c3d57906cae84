/*
 * Moves the entities held in g1 through g33 between relationship groups, and runs two blocking
 * sequences: one on the player and three props, and one on a single ped. CasinoPedsNeutral and
 * CasinoPedsHated each hash one group name and assign it to all 33 fields, so whichever runs last
 * decides the group. CreateBlockingHackingScene holds the script until its synchronized scene
 * ends, and starts it again once if it never begins. PedPickupNearestWeapon makes an unarmed ped
 * fetch a nearby pistol prop and then arms it.
 */
using System;
using GTA;
using GTA.Math;
using GTA.Native;

// ReSharper disable MixedBinaryOperators

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Set only while the retry call inside CreateBlockingHackingScene runs. The nested call
        /// sees it as true and so cannot retry again, which caps the attempts at two.
        /// </summary>
        private bool _hackRetrying;

        /// <summary>
        /// Chooses one group from heisttype and gives it to every one of the 33 fields, replacing
        /// any group set earlier, including the one set by CasinoPedsHated.
        /// </summary>
        private void CasinoPedsNeutral()
        {
            // The group defaults to AGGRESSIVE_INVESTIGATE. Only the exact string "gruppe" selects
            // PACIFIC_STANDARD_FINALE_GUARDS. A null heisttype is not equal to "gruppe", so it
            // keeps the default.
            int relationshipGroup = Function.Call<int>(Hash.GET_HASH_KEY,
                "AGGRESSIVE_INVESTIGATE");
            if (heisttype == "gruppe")
            {
                relationshipGroup =
                    Function.Call<int>(Hash.GET_HASH_KEY, "PACIFIC_STANDARD_FINALE_GUARDS");
            }

            if (heisttype != "gruppe")
            {
                relationshipGroup =
                    Function.Call<int>(Hash.GET_HASH_KEY, "AGGRESSIVE_INVESTIGATE");
            }

            // The group is hashed once above, and the same value is applied to each field in turn.
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g1, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g2, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g3, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g4, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g5, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g6, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g7, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g8, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g9, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g10, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g11, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g12, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g13, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g14, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g15, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g16, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g17, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g18, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g19, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g20, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g21, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g22, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g23, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g24, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g25, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g26, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g27, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g28, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g29, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g30, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g31, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g32, relationshipGroup);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g33, relationshipGroup);
        }

        /// <summary>
        /// Assigns the HATES_PLAYER group to all 33 fields, replacing whatever group
        /// CasinoPedsNeutral set.
        /// </summary>
        private void CasinoPedsHated()
        {
            var groupHash = Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g1, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g2, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g3, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g4, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g5, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g6, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g7, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g8, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g9, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g10, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g11, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g12, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g13, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g14, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g15, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g16, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g17, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g18, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g19, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g20, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g21, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g22, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g23, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g24, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g25, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g26, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g27, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g28, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g29, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g30, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g31, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g32, groupHash);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g33, groupHash);
        }

        /// <summary>
        /// Plays the player clip "hack_" plus name and blocks, yielding each frame, until the scene
        /// phase reaches 1.0. For example, name "x" gives the clips "hack_x", "hack_x_bag",
        /// "hack_x_laptop" and "hack_x_card".
        /// </summary>
        private void CreateBlockingHackingScene(string name)
        {
            // The scene is anchored at this fixed point, and its Z rotation comes from
            // _hackInfo.Heading. Moving the hack location means changing both.
            var hackingRoomCenter = new Vector3(2006.403f, 2934.783f, -84.37f);

            var bagModel = new Model("hei_prop_hei_securitypanel");
            var scene = Function.Call<int>(Hash.CREATE_SYNCHRONIZED_SCENE,
                hackingRoomCenter.X, hackingRoomCenter.Y, hackingRoomCenter.Z, 0f, 0f, _hackInfo.Heading, 2);
            // The player, _bagProp, _thermiteProp and _card all join the same scene handle, so
            // their clips stay in step. Each clip name adds a suffix to "hack_" plus name.
            Function.Call(Hash.TASK_SYNCHRONIZED_SCENE, Game.Player.Character, scene, LoadDict("anim@heists@ornate_bank@hack"), "hack_" + name, 8.0, -8.0, 3341, 16, 1148846080, 0);
            Function.Call(Hash.PLAY_SYNCHRONIZED_ENTITY_ANIM, _bagProp, scene, "hack_" + name + "_bag", LoadDict("anim@heists@ornate_bank@hack"), 8.0, -8.0, 0, 1148846080);
            Function.Call(Hash.PLAY_SYNCHRONIZED_ENTITY_ANIM, _thermiteProp, scene, "hack_" + name + "_laptop", LoadDict("anim@heists@ornate_bank@hack"), 8.0, -8.0, 0, 1148846080);
            Function.Call(Hash.PLAY_SYNCHRONIZED_ENTITY_ANIM, _card, scene, "hack_" + name + "_card", LoadDict("anim@heists@ornate_bank@hack"), 8.0, -8.0, 0, 1148846080);
            Function.Call(Hash.FORCE_ENTITY_AI_AND_ANIMATION_UPDATE, _bagProp);
            var ssloadtimeout = 0;
            var resethack = false;
            // The loop exits normally only when the phase reaches 1.0. The timeout check inside is
            // the only other way out.
            while (Function.Call<float>(Hash.GET_SYNCHRONIZED_SCENE_PHASE, scene) < 1.0f)
            {
                Script.Yield();
                ssloadtimeout++;
                // The check passes only once ssloadtimeout reaches 21, that is, after 21 yields,
                // and only while the phase is still exactly 0. A scene that has started but plays
                // slowly keeps the loop running, with no upper limit.
                if (ssloadtimeout > 20 && !(Function.Call<float>(Hash.GET_SYNCHRONIZED_SCENE_PHASE, scene) != 0.0f))
                {
                    resethack = true;
                    break;
                }
            }

            // A failed start retries once with the same name, and the retry creates a fresh scene.
            if (resethack && !_hackRetrying)
            {
                // The flag is set before the nested call and cleared after it. Only the outer call
                // can retry, and after a second failure the nested call simply returns.
                _hackRetrying = true;
                CreateBlockingHackingScene(name);
                _hackRetrying = false;
            }
            // Runs on every exit path, and also after a retry returns. In that case it applies to
            // this call's own scene handle, not the one the retry created.
            Function.Call(Hash.TAKE_OWNERSHIP_OF_SYNCHRONIZED_SCENE, scene);
        }

        /// <summary>
        /// Acts only when a pistol prop lies within 100 units of the ped and the ped's current
        /// weapon is Unarmed. In every other case the method returns without doing anything.
        /// </summary>
        private void PedPickupNearestWeapon(Ped ped)
        {
            // Finds the closest object whose model hash matches "w_pi_pistol", searching from the
            // ped's position.
            var nearestWep = Function.Call<Prop>(Hash.GET_CLOSEST_OBJECT_OF_TYPE, ped.Position.X, ped.Position.Y, ped.Position.Z, 100.0,
                Function.Call<int>(Hash.GET_HASH_KEY, "w_pi_pistol"), 0, 0, 0);
            if (nearestWep != null && nearestWep.Exists() &&
                         ped.Weapons.Current.Hash.Equals(WeaponHash.Unarmed))
            {
                // Clears the ped's tasks and weapons first, so the pickup sequence starts from a
                // clean state and the pistol given later is the only weapon.
                ped.Task.ClearAllImmediately();
                ped.Weapons.RemoveAll();
                var pickupWeapon = new TaskSequence();
                pickupWeapon.AddTask.RunTo(nearestWep.Position);
                pickupWeapon.AddTask.PlayAnimation("pickup_object", "pickup_low", 8.0f, -1, false, 0);
                pickupWeapon.Close();
                ped.Task.PerformSequence(pickupWeapon);
                // Pauses the script for a fixed 750 ms and does not check whether the sequence has
                // finished. The prop is then deleted, and the weapon given, whatever stage the ped
                // has reached.
                Wait(750);
                nearestWep.Delete();
                nearestWep = null;
                // Gives a Pistol with 9999 ammo. The two true flags equip it in hand, so later
                // calls see a current weapon other than Unarmed and skip the pickup.
                ped.Weapons.Give(WeaponHash.Pistol, 9999, true, true);
            }
        }
    }
}
