/*
 * Runs a two-phase prison bus heist as one long blocking script call, with Globals.progress
 * choosing the phase. In phase 1 (progress 1), armed officers spawn at one of five random places:
 * fifteen at the police station, one elsewhere. The player takes the transport schedule and brings
 * the wanted level to zero; then progress becomes 2 and PrisonBus calls itself. In phase 2, a bus
 * with a driver and three passengers spawns at one of nine random entries, and the player is paid
 * after threatening or killing the driver and losing the police. The fields black and black2 drive
 * the nested loops, and each loop pass calls TickWhile and then Wait(5); player death or a dead
 * passenger sets progress to 0 and clears the peds around a reference ped.
 */
using GTA;
using GTA.Native;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using GTA.Math;

namespace Gestures
{
    public partial class Gestures : Script
    {
    /// <summary>
    /// Runs frames until the (dead, then respawned) player is more than the given distance from
    /// the entity, and returns that distance.
    /// </summary>
    private float WaitUntilPlayerIsFartherThan(Entity entity, float distance)
    {
        // The first distance is read before the loop, so an entity already beyond the threshold
        // returns at once without spending a frame.
        float Pdistance = Game.Player.Character.Position.DistanceTo(entity.Position);
        while (Pdistance <= distance)
        {
            // Each pass runs TickWhile and then yields for 5 ms. This lets the game advance, so
            // the player can respawn and move while this method waits; without the Wait the loop
            // would hold the script thread and the distance would never change.
            TickWhile();
            Wait(5);
            // The distance is read again after the wait, so the loop test always uses the position
            // from after the game has advanced.
            Pdistance = Game.Player.Character.Position.DistanceTo(entity.Position);
        }
        // The loop exits only once the distance is no longer at or below the threshold. For a
        // threshold of 130, a returned value such as 131.2 is what lets the caller's "Pdistance >
        // 130.0F" check go on to the cleanup.
        return Pdistance;
    }

    /// <summary>
    /// Blocks the calling script for the whole job, because every phase is a loop that yields with
    /// Wait. With progress 1 it runs phase 1 and ends it by setting progress to 2 and calling
    /// itself. With progress 2 it runs only the bus phase. With any other value it plays just the
    /// intro sound, shard and music, then returns.
    /// </summary>
    public void PrisonBus()
        {
            // The intro spaces the timer sound, the shard, the music prepare and the music trigger
            // about one second apart. A recursive call from phase 1 replays this sequence, adding
            // three more seconds before the bus phase starts.
            Wait(1000);
            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
            NativeUI.BigMessageThread.MessageInstance.ShowSimpleShard("Heist", "Free the prisoners from the prison bus.", 5000);
            Wait(1000);
            // Every stop path below uses the same prepare-then-trigger order for the stop event,
            // followed by cancelling both the start and stop events.
            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_START"); //Prepare heist music
            Wait(1000);
            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_START"); //Start heist music
            // The check needs progress to be exactly 1. Phase 1 always finishes by setting
            // progress to 0 or 2 before this call returns to the check at the bus phase.
            if (Globals.progress == 1)
            {
                //Random Location
                // Next(1, 6) excludes the upper bound, so randomized is 1 to 5 and exactly one of
                // the five location branches below runs. The value is drawn fresh on every call,
                // so a restarted job may pick a different place.
                int randomized = new Random().Next(1, 6);
                // The police station variant differs from the other four. It marks a fixed spot
                // with the shared tblip instead of a blip on a ped, and it spawns fifteen guards.
                if (randomized == 1)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1); // SOUND ID -1 on FRONTEND STREAM!
                    GTA.UI.Notify("~b~Job: ~w~First we're going to need the transport schedule for the prison bus. Go to the Police Station and steal it.");
                    // tblip is a field rather than a local. Both the death handler and the pickup
                    // step remove it later, and the blip's position is also the spot the player
                    // must reach within 1 unit.
                    tblip = World.CreateBlip(new Vector3(438.8f, -995.86f, 30.69f));
                    tblip.Sprite = (BlipSprite)525;
                    tblip.Color = BlipColor.Blue;
                    tblip.ShowRoute = true;
                    // black must be true before the loops at the next steps, because both the
                    // outer wait loop and the lose-the-cops loop test it. Only the death cleanup
                    // and the success handoff set it to false.
                    black = true;
                    Vector3 pickupPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, 438.8f, -995.86f, 30.69f, 0, 0, 0);
                    Ped[] peds = World.GetNearbyPeds(pickupPos, 150);
                    foreach (Ped ped in peds)
                    {
                        ped.Delete();
                    }
                    // The COP relationship group hash is computed once here and given to every
                    // guard, so all fifteen share that group.
                    int cops = Function.Call<int>(Hash.GET_HASH_KEY, "COP");          
                    // Every guard follows the same five steps: spawn with a model hash, set the
                    // heading, set health to 100, give a pistol with 9999 rounds, and join the cop
                    // group. This first guard, Guard, also serves later as the centre for the
                    // death distance check and for the cleanup.
                    Ped Guard = World.CreatePed(1581098148, new Vector3(437.36f, -986.89f, 30.69f));
                    Guard.Heading = 0.56f;
                    Guard.Health = 100;
                    Guard.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard, cops);
                    Ped Guard2 = World.CreatePed(368603149, new Vector3(441.01f, -978.58f, 30.69f));
                    Guard2.Heading = 181.19f;
                    Guard2.Health = 100;
                    Guard2.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard2, cops);
                    Ped Guard3 = World.CreatePed(1581098148, new Vector3(443.17f, -975.66f, 30.69f));
                    Guard3.Heading = 354.21f;
                    Guard3.Health = 100;
                    Guard3.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard3, cops);
                    Ped Guard4 = World.CreatePed(368603149, new Vector3(446.47f, -988.72f, 30.69f));
                    Guard4.Heading = 3.66f;
                    Guard4.Health = 100;
                    Guard4.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard4, cops);
                    Ped Guard5 = World.CreatePed(1581098148, new Vector3(448.29f, -972.91f, 30.69f));
                    Guard5.Heading = 160.22f;
                    Guard5.Health = 100;
                    Guard5.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard5, cops);
                    Ped Guard6 = World.CreatePed(368603149, new Vector3(447.09f, -976.06f, 30.69f));
                    Guard6.Heading = 339.88f;
                    Guard6.Health = 100;
                    Guard6.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard6, cops);
                    Ped Guard7 = World.CreatePed(1581098148, new Vector3(443.59f, -995.1f, 30.69f));
                    Guard7.Heading = 269.2f;
                    Guard7.Health = 100;
                    Guard7.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard7, cops);
                    Ped Guard8 = World.CreatePed(368603149, new Vector3(439.25f, -994.02f, 30.69f));
                    Guard8.Heading = 81.88f;
                    Guard8.Health = 100;
                    Guard8.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard8, cops);
                    Ped Guard9 = World.CreatePed(1581098148, new Vector3(439.04f, -992.13f, 30.69f));
                    Guard9.Heading = 107.51f;
                    Guard9.Health = 100;
                    Guard9.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard9, cops);
                    // Guards 10 to 12 and 14 to 15 spawn at heights other than the 30.69 used by
                    // the rest. Moving the station coordinates means adjusting those heights as
                    // well.
                    Ped Guard10 = World.CreatePed(368603149, new Vector3(458.43f, -985.13f, 26.67f));
                    Guard10.Heading = 265.67f;
                    Guard10.Health = 100;
                    Guard10.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard10, cops);
                    Ped Guard11 = World.CreatePed(1581098148, new Vector3(460.47f, -991.7f, 24.91f));
                    Guard11.Heading = 324.85f;
                    Guard11.Health = 100;
                    Guard11.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard11, cops);
                    Ped Guard12 = World.CreatePed(1581098148, new Vector3(463.96f, -1007.83f, 25.57f));
                    Guard12.Heading = 357.33f;
                    Guard12.Health = 100;
                    Guard12.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard12, cops);
                    Ped Guard13 = World.CreatePed(368603149, new Vector3(454f, -989f, 30.69f));
                    Guard13.Heading = 359.2f;
                    Guard13.Health = 100;
                    Guard13.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard13, cops);
                    Ped Guard14 = World.CreatePed(1581098148, new Vector3(469.34f, -985f, 33.89f));
                    Guard14.Heading = 92.64f;
                    Guard14.Health = 100;
                    Guard14.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard14, cops);
                    Ped Guard15 = World.CreatePed(368603149, new Vector3(463.67f, -982.61f, 43.69f));
                    Guard15.Heading = 95.52f;
                    Guard15.Health = 100;
                    Guard15.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard15, cops);
                    Wait(15);
                    // This outer loop covers the approach and the pickup. Inside it, a second loop
                    // keeps running until the cops are lost, and that loop also depends on black,
                    // so either exit condition ends both loops.
                    while (black == true)
                    {
                        // On death the music is stopped and progress is zeroed, then the script
                        // waits until the player is more than 130 units from the first guard
                        // before the cleanup runs and the loop ends.
                        if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                        {
                            // The stop event is prepared, given 500 ms, and then triggered. After
                            // that, both the start and stop events are cancelled so that no heist
                            // music stays queued.
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                            // Setting progress to 0 makes any later call of PrisonBus skip both
                            // phases until progress is set again elsewhere.
                            Globals.progress = 0;
                            // The route blip is removed before the long distance wait, so it no
                            // longer shows while the player respawns.
                            tblip.Remove();
                            // The cleanup is held back until the player is more than 130 units
                            // from the first guard. It then reaches 150 units around that guard,
                            // so the other fourteen guards near the station fall inside its
                            // radius.
                            float Pdistance = WaitUntilPlayerIsFartherThan(Guard, 130.0F);
                            if (Pdistance > 130.0F)
                            {
                                black = false;
                                black2 = false;
                                // GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS with a zero offset gives
                                // the guard's own world position, which is the centre of the
                                // cleanup.
                                Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 150);
                                foreach (Ped ped in nearbyPeds)
                                {
                                    // Each ped returned within 150 units is killed first and then
                                    // deleted.
                                    ped.Kill();
                                    ped.Delete();
                                }
                                // The break leaves the outer loop. Progress is now 0, so the bus
                                // phase check further down is skipped as well.
                                break;
                            }
                        }
                        // These two flags are read before TickWhile and Wait. The subtitles below
                        // therefore reflect the player's position from before this pass's pause.
                        // The first flag tests a 120-unit radius around a point near the station,
                        // and the second tests a 1-unit radius around the pickup spot.
                        var distance = Game.Player.Character.Position.DistanceTo(new Vector3(434.0f, -982f, 30.0f)) < 120f;
                        var distance2 = Game.Player.Character.Position.DistanceTo(new Vector3(438.8f, -995.86f, 30.69f)) < 1f;
                        // The wanted level is raised inside 15 units of the pickup spot whenever
                        // it is 0 or 1. For example, arriving with no stars sets it to 2. Since 2
                        // is above 1, the block does not run again until the level falls back to 1
                        // or 0.
                        if (Game.Player.Character.Position.DistanceTo(new Vector3(438.8f, -995.86f, 30.69f)) < 15f && (Game.Player.WantedLevel <= 1)) //Wanted star on rob
                        {
                            // Police attention is turned back on and the cap is raised to 5 before
                            // the level is set, so an earlier lower cap or ignore flag does not
                            // keep the two stars from applying.
                            Game.Player.IgnoredByPolice = false;
                            Game.MaxWantedLevel = 5;
                            Game.Player.WantedLevel = 2;
                        }
                        TickWhile();
                        Wait(5);
                        // The two subtitle checks are exact complements, so each pass shows
                        // exactly one: the station prompt outside 120 units, the steal prompt
                        // inside.
                        if (distance == false)
                        {
                            GTA.UI.ShowSubtitle("Go to the ~y~Police Station.", 5000);
                        }
                        if (distance == true) // Start stealing
                        {
                            GTA.UI.ShowSubtitle("Steal the ~g~transport schedule.", 5000);
                        }
                        // The help text only appears while the player stands within 1 unit of the
                        // pickup spot. It is drawn again on every pass, so stepping away makes it
                        // disappear.
                        if (distance2 == true) //Press E to steal
                        {
                            DisplayHelpText("Press ~INPUT_CONTEXT~ to steal the transport schedule.");
                            // IsControlJustPressed is true only on the frame the control goes
                            // down. Holding the key therefore starts the pickup once, and a press
                            // on a pass where distance2 was false is missed.
                            if (Game.IsControlJustPressed(2, GTA.Control.Context))
                            {
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "PICKUP_WEAPON_SMOKEGRENADE", "HUD_FRONTEND_WEAPONS_PICKUPS_SOUNDSET", 1);                                
                                // The blip is removed as soon as the schedule is taken. From here
                                // the only goal is to lose the wanted level that the station
                                // approach set.
                                tblip.Remove();
                                // This inner loop replaces the approach loop until the wanted
                                // level reaches zero or the player dies. Because it tests the same
                                // black field, ending it also ends the outer loop on its next
                                // check.
                                while (black == true)
                                {
                                    if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                                    {
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                                        Globals.progress = 0;
                                        tblip.Remove();
                                        // This death path uses the same 130-unit threshold and the
                                        // same first guard as the approach loop, so the cleanup
                                        // covers the same 150-unit area.
                                        float Pdistance = WaitUntilPlayerIsFartherThan(Guard, 130.0F);
                                        if (Pdistance > 130.0F)
                                        {
                                            black = false;
                                            black2 = false;
                                            Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                            Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 150);
                                            foreach (Ped ped in nearbyPeds)
                                            {
                                                ped.Kill();
                                                ped.Delete();
                                            }
                                            break;
                                        }
                                    }
                                    TickWhile();
                                    Wait(5);
                                    // For an integer wanted level, the checks "at least 1" and
                                    // "below 1" are complements. Each pass therefore either shows
                                    // the lose-the-cops subtitle or finishes the phase.
                                    if (Game.Player.WantedLevel >= 1) //Actual Lose The Cops Loop
                                    {
                                        GTA.UI.ShowSubtitle("Lose the Cops.", 5000);
                                    }
                                    if (Game.Player.WantedLevel < 1) //If You Lost The Stars END!
                                    {                                        
                                        // On success, peds within 150 units of the first guard are
                                        // only deleted, not killed first as in the death paths.
                                        Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                        Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 150);
                                        foreach (Ped ped in nearbyPeds)
                                        {
                                            ped.Delete();
                                        }
                                        // Progress must be 2 before the recursive call so that
                                        // call enters the bus phase. black is cleared so that,
                                        // once the call returns, both phase 1 loops stop.
                                        Globals.progress = 2;
                                        black = false;
                                        // The recursive call only returns once the bus phase has
                                        // ended. Every path that ends it sets progress to 0, so
                                        // the progress 2 check in this outer call does not run the
                                        // bus phase a second time.
                                        PrisonBus();
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
                // The apartment variant spawns a single officer with a blip attached to him, so
                // the route follows the ped. The death threshold here is 30 units and the cleanup
                // radius is 50.
                if (randomized == 2)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1); // SOUND ID -1 on FRONTEND STREAM!
                    GTA.UI.Notify("~b~Job: ~w~First we're going to need the transport schedule for the prison bus. Go to the officers apartment and steal it.");
                    black = true;
                    int cops = Function.Call<int>(Hash.GET_HASH_KEY, "COP");
                    // This Guard is the ped the player must kill, and he is also the centre for
                    // every distance check, death wait and cleanup in this branch.
                    Ped Guard = World.CreatePed(1581098148, new Vector3(-111.79f, -11.49f, 70.52f));
                    Guard.Heading = 103.88f;
                    Guard.Health = 100;
                    Guard.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard, cops);
                    // AddBlip attaches the blip to the ped. It is then reached through CurrentBlip
                    // both to style it and to remove it.
                    Guard.AddBlip();
                    Guard.CurrentBlip.Sprite = (BlipSprite)525;
                    Guard.CurrentBlip.Color = BlipColor.Blue;
                    Guard.CurrentBlip.ShowRoute = true;
                    Wait(15);
                    while (black == true)
                    {
                        if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                            Globals.progress = 0;
                            // The blip is removed through the ped that carries it, before the wait
                            // for the player to move away.
                            Guard.CurrentBlip.Remove();
                            // A respawned player must be more than 30 units from the officer
                            // before the cleanup runs.
                            float Pdistance = WaitUntilPlayerIsFartherThan(Guard, 30.0F);
                            if (Pdistance > 30.0F)
                            {
                                black = false;
                                black2 = false;
                                Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                // The cleanup reaches 50 units around the officer, so only peds
                                // close to him are killed and deleted.
                                Ped[] peds = World.GetNearbyPeds(guardPos, 50);
                                foreach (Ped ped in peds)
                                {
                                    ped.Kill();
                                    ped.Delete();
                                }
                                break;
                            }
                        }
                        // Both flags measure to the officer's current position, so they follow him
                        // if he moves. Inside 20 units the prompts switch to the officer, and
                        // inside 1 unit the pickup becomes possible.
                        var distance = Game.Player.Character.Position.DistanceTo(Guard.Position) < 20f;
                        var distance2 = Game.Player.Character.Position.DistanceTo(Guard.Position) < 1f;
                        TickWhile();
                        Wait(5);
                        if (distance == false)
                        {
                            GTA.UI.ShowSubtitle("Go to the ~y~officers apartment.", 5000);
                        }
                        if (distance == true)
                        {
                            // The two IsDead checks are complements: the steal prompt appears once
                            // the officer is dead, and the take-out prompt while he is alive.
                            if (Guard.IsDead == true)
                            {
                                GTA.UI.ShowSubtitle("Steal the ~g~transport schedule.", 5000);
                            }
                            if (Guard.IsDead == false)
                            {
                                GTA.UI.ShowSubtitle("Take out the ~r~police officer.", 5000);
                            }
                        }
                        // The pickup needs both a dead officer and the player within 1 unit of his
                        // body. Standing next to a live officer shows nothing.
                        if (distance2 == true && Guard.IsDead == true) //Press E to steal
                        {
                            DisplayHelpText("Press ~INPUT_CONTEXT~ to steal the transport schedule.");
                            if (Game.IsControlJustPressed(2, GTA.Control.Context))
                            {
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "PICKUP_WEAPON_SMOKEGRENADE", "HUD_FRONTEND_WEAPONS_PICKUPS_SOUNDSET", 1);
                                Guard.CurrentBlip.Remove();
                                // This branch sets no wanted level itself. If the player has no
                                // stars when taking the schedule, the loop below finishes on its
                                // first pass.
                                while (black == true)
                                {
                                    if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                                    {
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                                        Globals.progress = 0;
                                        Guard.CurrentBlip.Remove();
                                        float Pdistance = WaitUntilPlayerIsFartherThan(Guard, 30.0F);
                                        if (Pdistance > 30.0F)
                                        {
                                            black = false;
                                            black2 = false;
                                            Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                            // Inside this loop, the death cleanup deletes the
                                            // nearby peds without killing them first.
                                            Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 50);
                                            foreach (Ped ped in nearbyPeds)
                                            {
                                                ped.Delete();
                                            }
                                            break;
                                        }
                                    }
                                    TickWhile();
                                    Wait(5);
                                    if (Game.Player.WantedLevel >= 1) //Actual Lose The Cops Loop
                                    {
                                        GTA.UI.ShowSubtitle("Lose the Cops.", 5000);
                                    }
                                    if (Game.Player.WantedLevel < 1) //If You Lost The Stars END!
                                    {
                                        // Success clears peds within 50 units of the officer.
                                        // Progress is then set to 2 and the method calls itself,
                                        // as in the station branch.
                                        Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                        Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 50);
                                        foreach (Ped ped in nearbyPeds)
                                        {
                                            ped.Delete();
                                        }
                                        Globals.progress = 2;
                                        black = false;
                                        PrisonBus();
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
                // The first store variant runs the same flow as the apartment one, with a
                // different spawn point, model hash and store prompts.
                if (randomized == 3)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1); // SOUND ID -1 on FRONTEND STREAM!
                    GTA.UI.Notify("~b~Job: ~w~First we're going to need the transport schedule for the prison bus. The officer is in a store, kill him and steal it.");
                    black = true;
                    int cops = Function.Call<int>(Hash.GET_HASH_KEY, "COP");
                    // This officer, like the one in the apartment branch, is the target, the
                    // centre of every distance check, and the cleanup centre.
                    Ped Guard = World.CreatePed(368603149, new Vector3(-1821.61f, 792.51f, 138.13f));
                    Guard.Heading = 325.29f;
                    Guard.Health = 100;
                    Guard.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard, cops);
                    Guard.AddBlip();
                    Guard.CurrentBlip.Sprite = (BlipSprite)525;
                    Guard.CurrentBlip.Color = BlipColor.Blue;
                    Guard.CurrentBlip.ShowRoute = true;
                    Wait(15);
                    while (black == true)
                    {
                        if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                            Globals.progress = 0;
                            Guard.CurrentBlip.Remove();
                            // As in the apartment branch, the respawn wait uses 30 units and the
                            // cleanup uses 50 units around the officer.
                            float Pdistance = WaitUntilPlayerIsFartherThan(Guard, 30.0F);
                            if (Pdistance > 30.0F)
                            {
                                black = false;
                                black2 = false;
                                Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                Ped[] peds = World.GetNearbyPeds(guardPos, 50);
                                foreach (Ped ped in peds)
                                {
                                    ped.Kill();
                                    ped.Delete();
                                }
                                break;
                            }
                        }
                        var distance = Game.Player.Character.Position.DistanceTo(Guard.Position) < 20f;
                        var distance2 = Game.Player.Character.Position.DistanceTo(Guard.Position) < 1f;
                        // TickWhile and Wait run between reading the flags and using them, so the
                        // prompts below use the positions from before the pause.
                        TickWhile();
                        Wait(5);
                        if (distance == false)
                        {
                            GTA.UI.ShowSubtitle("Go to the ~y~store.", 5000);
                        }
                        if (distance == true)
                        {
                            if (Guard.IsDead == true)
                            {
                                GTA.UI.ShowSubtitle("Steal the ~g~transport schedule.", 5000);
                            }
                            if (Guard.IsDead == false)
                            {
                                GTA.UI.ShowSubtitle("Take out the ~r~police officer.", 5000);
                            }
                        }
                        // The officer must be dead and the player within 1 unit of him before the
                        // context press takes the schedule.
                        if (distance2 == true && Guard.IsDead == true) //Press E to steal
                        {
                            DisplayHelpText("Press ~INPUT_CONTEXT~ to steal the transport schedule.");
                            if (Game.IsControlJustPressed(2, GTA.Control.Context))
                            {
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "PICKUP_WEAPON_SMOKEGRENADE", "HUD_FRONTEND_WEAPONS_PICKUPS_SOUNDSET", 1);
                                Guard.CurrentBlip.Remove();
                                while (black == true)
                                {
                                    if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                                    {
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                                        Globals.progress = 0;
                                        Guard.CurrentBlip.Remove();
                                        float Pdistance = WaitUntilPlayerIsFartherThan(Guard, 30.0F);
                                        if (Pdistance > 30.0F)
                                        {
                                            black = false;
                                            black2 = false;
                                            Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                            Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 50);
                                            foreach (Ped ped in nearbyPeds)
                                            {
                                                ped.Delete();
                                            }
                                            break;
                                        }
                                    }
                                    TickWhile();
                                    Wait(5);
                                    if (Game.Player.WantedLevel >= 1) //Actual Lose The Cops Loop
                                    {
                                        GTA.UI.ShowSubtitle("Lose the Cops.", 5000);
                                    }
                                    // Losing every star ends phase 1 here the same way as in the
                                    // other branches: clear nearby peds, set progress to 2, clear
                                    // black, and recurse into the bus phase.
                                    if (Game.Player.WantedLevel < 1) //If You Lost The Stars END!
                                    {                                        
                                        Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                        Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 50);
                                        foreach (Ped ped in nearbyPeds)
                                        {
                                            ped.Delete();
                                        }
                                        Globals.progress = 2;
                                        black = false;
                                        PrisonBus();
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
                // The second store variant shows the same notification as the first and differs
                // only in the spawn point and heading.
                if (randomized == 4)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1); // SOUND ID -1 on FRONTEND STREAM!
                    GTA.UI.Notify("~b~Job: ~w~First we're going to need the transport schedule for the prison bus. The officer is in a store, kill him and steal it.");
                    black = true;
                    int cops = Function.Call<int>(Hash.GET_HASH_KEY, "COP");
                    Ped Guard = World.CreatePed(1581098148, new Vector3(1707.43f, 4929.99f, 42.06f));
                    Guard.Heading = 326.00f;
                    Guard.Health = 100;
                    Guard.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard, cops);
                    Guard.AddBlip();
                    Guard.CurrentBlip.Sprite = (BlipSprite)525;
                    Guard.CurrentBlip.Color = BlipColor.Blue;
                    Guard.CurrentBlip.ShowRoute = true;
                    Wait(15);
                    while (black == true)
                    {
                        if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                            Globals.progress = 0;
                            Guard.CurrentBlip.Remove();
                            // A respawned player must move more than 30 units from this officer
                            // before the 50-unit cleanup runs.
                            float Pdistance = WaitUntilPlayerIsFartherThan(Guard, 30.0F);
                            if (Pdistance > 30.0F)
                            {
                                black = false;
                                black2 = false;
                                Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                Ped[] peds = World.GetNearbyPeds(guardPos, 50);
                                foreach (Ped ped in peds)
                                {
                                    ped.Kill();
                                    ped.Delete();
                                }
                                break;
                            }
                        }
                        var distance = Game.Player.Character.Position.DistanceTo(Guard.Position) < 20f;
                        var distance2 = Game.Player.Character.Position.DistanceTo(Guard.Position) < 1f;
                        TickWhile();
                        Wait(5);
                        if (distance == false)
                        {
                            GTA.UI.ShowSubtitle("Go to the ~y~store.", 5000);
                        }
                        if (distance == true)
                        {
                            if (Guard.IsDead == true)
                            {
                                GTA.UI.ShowSubtitle("Steal the ~g~transport schedule.", 5000);
                            }
                            if (Guard.IsDead == false)
                            {
                                GTA.UI.ShowSubtitle("Take out the ~r~police officer.", 5000);
                            }
                        }
                        // The pickup keeps the same rule as the other single-officer branches: the
                        // officer must be dead and the player within 1 unit.
                        if (distance2 == true && Guard.IsDead == true) //Press E to steal
                        {
                            DisplayHelpText("Press ~INPUT_CONTEXT~ to steal the transport schedule.");
                            if (Game.IsControlJustPressed(2, GTA.Control.Context))
                            {
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "PICKUP_WEAPON_SMOKEGRENADE", "HUD_FRONTEND_WEAPONS_PICKUPS_SOUNDSET", 1);
                                Guard.CurrentBlip.Remove();
                                while (black == true)
                                {
                                    if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                                    {
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                                        Globals.progress = 0;
                                        Guard.CurrentBlip.Remove();
                                        float Pdistance = WaitUntilPlayerIsFartherThan(Guard, 30.0F);
                                        if (Pdistance > 30.0F)
                                        {
                                            black = false;
                                            black2 = false;
                                            Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                            Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 50);
                                            foreach (Ped ped in nearbyPeds)
                                            {
                                                ped.Delete();
                                            }
                                            break;
                                        }
                                    }
                                    TickWhile();
                                    Wait(5);
                                    if (Game.Player.WantedLevel >= 1) //Actual Lose The Cops Loop
                                    {
                                        GTA.UI.ShowSubtitle("Lose the Cops.", 5000);
                                    }
                                    // The handoff to the bus phase happens only once the wanted
                                    // level is zero, whatever it was when the schedule was taken.
                                    if (Game.Player.WantedLevel < 1) //If You Lost The Stars END!
                                    {                                        
                                        Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                        Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 50);
                                        foreach (Ped ped in nearbyPeds)
                                        {
                                            ped.Delete();
                                        }
                                        Globals.progress = 2;
                                        black = false;
                                        PrisonBus();
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
                // The third store variant runs the same single-officer flow at another spawn
                // point.
                if (randomized == 5)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1); // SOUND ID -1 on FRONTEND STREAM!
                    GTA.UI.Notify("~b~Job: ~w~First we're going to need the transport schedule for the prison bus. The officer is in a store, kill him and steal it.");
                    black = true;
                    int cops = Function.Call<int>(Hash.GET_HASH_KEY, "COP");
                    Ped Guard = World.CreatePed(1581098148, new Vector3(1155.92f, -320.3f, 69.21f));
                    Guard.Heading = 13.15f;
                    Guard.Health = 100;
                    Guard.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, Guard, cops);
                    Guard.AddBlip();
                    Guard.CurrentBlip.Sprite = (BlipSprite)525;
                    Guard.CurrentBlip.Color = BlipColor.Blue;
                    Guard.CurrentBlip.ShowRoute = true;
                    Wait(15);
                    while (black == true)
                    {
                        if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                            Globals.progress = 0;
                            Guard.CurrentBlip.Remove();
                            float Pdistance = WaitUntilPlayerIsFartherThan(Guard, 30.0F);
                            if (Pdistance > 30.0F)
                            {
                                black = false;
                                black2 = false;
                                Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                // In this variant the approach-loop death cleanup deletes the peds
                                // within 50 units without killing them first, unlike the other
                                // single-officer variants.
                                Ped[] peds = World.GetNearbyPeds(guardPos, 50);
                                foreach (Ped ped in peds)
                                {
                                    ped.Delete();
                                }
                                break;
                            }
                        }
                        var distance = Game.Player.Character.Position.DistanceTo(Guard.Position) < 20f;
                        var distance2 = Game.Player.Character.Position.DistanceTo(Guard.Position) < 1f;
                        TickWhile();
                        Wait(5);
                        if (distance == false)
                        {
                            GTA.UI.ShowSubtitle("Go to the ~y~store.", 5000);
                        }
                        if (distance == true)
                        {
                            if (Guard.IsDead == true)
                            {
                                GTA.UI.ShowSubtitle("Steal the ~g~transport schedule.", 5000);
                            }
                            if (Guard.IsDead == false)
                            {
                                GTA.UI.ShowSubtitle("Take out the ~r~police officer.", 5000);
                            }
                        }
                        if (distance2 == true && Guard.IsDead == true) //Press E to steal
                        {
                            DisplayHelpText("Press ~INPUT_CONTEXT~ to steal the transport schedule.");
                            if (Game.IsControlJustPressed(2, GTA.Control.Context))
                            {
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "PICKUP_WEAPON_SMOKEGRENADE", "HUD_FRONTEND_WEAPONS_PICKUPS_SOUNDSET", 1);
                                Guard.CurrentBlip.Remove();
                                while (black == true)
                                {
                                    if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                                    {
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                                        Globals.progress = 0;
                                        Guard.CurrentBlip.Remove();
                                        // The death wait inside the lose-the-cops loop uses the
                                        // same 30-unit threshold as the approach loop in this
                                        // branch.
                                        float Pdistance = WaitUntilPlayerIsFartherThan(Guard, 30.0F);
                                        if (Pdistance > 30.0F)
                                        {
                                            black = false;
                                            black2 = false;
                                            Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                            Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 50);
                                            foreach (Ped ped in nearbyPeds)
                                            {
                                                ped.Delete();
                                            }
                                            break;
                                        }
                                    }
                                    TickWhile();
                                    Wait(5);
                                    if (Game.Player.WantedLevel >= 1) //Actual Lose The Cops Loop
                                    {
                                        GTA.UI.ShowSubtitle("Lose the Cops.", 5000);
                                    }
                                    if (Game.Player.WantedLevel < 1) //If You Lost The Stars END!
                                    {
                                        Vector3 guardPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Guard, 0, 0, 0);
                                        Ped[] nearbyPeds = World.GetNearbyPeds(guardPos, 50);
                                        foreach (Ped ped in nearbyPeds)
                                        {
                                            ped.Delete();
                                        }
                                        // Progress 2 is written before the recursive call so that
                                        // the call goes straight into the bus phase; black is
                                        // cleared so the loops here end once it returns.
                                        Globals.progress = 2;
                                        black = false;
                                        PrisonBus();
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // The bus phase is reached either directly, when PrisonBus is called with progress
            // already at 2, or through the recursion at the end of phase 1.
            if (Globals.progress == 2)
            {
                Wait(15);
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1); // SOUND ID -1 on FRONTEND STREAM!
                GTA.UI.Notify("~b~Job: ~w~The Prison Bus has been marked on your map. Free the prisoners.");
                // Next(1, 10) yields 1 to 9, and exactly one of the nine checks below matches.
                // Entry 8 repeats entry 1's coordinates and entry 9 repeats entry 7's, so those
                // two spots each come up with a chance of 2 in 9 and the other five with 1 in 9.
                int heist = new Random().Next(1, 10);
                if (heist == 1)
                {
                    // The chosen spawn point is kept in Globals, so it stays set after this call
                    // returns. Every later spawn and clearing step in this phase reads it from
                    // there.
                    Globals.xpos = 1919.4774f;
                    Globals.ypos = 2602.0269f;
                    Globals.zpos = 46.4324f;
                    Globals.heading = 272.8f;
                }
                if (heist == 2)
                {
                    Globals.xpos = 2458.9258f;
                    Globals.ypos = 5111.578f;
                    Globals.zpos = 46.9978f;
                    Globals.heading = 240.0086f;
                }
                if (heist == 3)
                {
                    Globals.xpos = 366.9089f;
                    Globals.ypos = 3605.2026f;
                    Globals.zpos = 33.4441f;
                    Globals.heading = 268.4441f;
                }
                if (heist == 4)
                {
                    Globals.xpos = -1378.026f;
                    Globals.ypos = 2436.7444f;
                    Globals.zpos = 27.9743f;
                    Globals.heading = 113.549f;
                }
                if (heist == 5)
                {
                    Globals.xpos = 3267.87f;
                    Globals.ypos = 5146.36f;
                    Globals.zpos = 19.22f;
                    Globals.heading = 102.33f;
                }
                if (heist == 6)
                {
                    Globals.xpos = -1893.23f;
                    Globals.ypos = 2011.69f;
                    Globals.zpos = 141.1f;
                    Globals.heading = 236.22f;
                }
                if (heist == 7)
                {
                    Globals.xpos = -1033.3f;
                    Globals.ypos = -2666.38f;
                    Globals.zpos = 13.51f;
                    Globals.heading = 218.46f;
                }
                if (heist == 8)
                {
                    Globals.xpos = 1919.4774f;
                    Globals.ypos = 2602.0269f;
                    Globals.zpos = 46.4324f;
                    Globals.heading = 272.8f;
                }
                if (heist == 9)
                {
                    Globals.xpos = -1033.3f;
                    Globals.ypos = -2666.38f;
                    Globals.zpos = 13.51f;
                    Globals.heading = 218.46f;
                }
                GTA.UI.ShowSubtitle("Free the ~b~prisoners ~w~from the ~y~Prison Bus.", 5000);
                // black is set again because phase 1 cleared it. black2 starts false so the
                // lose-the-cops loop is not entered until the driver is threatened or dead.
                black = true;
                black2 = false;
                // Peds within 30 units of the spawn point are killed and deleted, and vehicles
                // there are deleted, before the bus and crew appear on that spot.
                Ped[] peds = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30);
                foreach (Ped ped in peds)
                {
                    ped.Kill();
                    ped.Delete();
                }
                Vehicle[] cars = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30);
                foreach (Vehicle car in cars)
                {
                    car.Delete();
                }
                // The bus model is requested before CreateVehicle, which then places the bus at
                // the chosen spawn point.
                Model busmodel = new Model(VehicleHash.PBus);
                busmodel.Request(10);
                Vehicle police = World.CreateVehicle(busmodel, new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 272.8f);
                // A two-second wait separates creating the bus from adding its blip and crew.
                Wait(2000);
                // policeblip is local to this call. It is removed when the job fails, and also
                // when the driver is threatened or killed; those two paths check Exists first.
                Blip policeblip = police.AddBlip();
                policeblip.Sprite = (BlipSprite)513;
                policeblip.Color = BlipColor.Blue;
                policeblip.ShowRoute = true;
                // The driver spawns at the spawn point and is put straight into the driver seat.
                // He then gets full driving ability and a wander task at speed 20 with the given
                // flag value, so the bus starts moving away.
                Ped driver = World.CreatePed(2141384740, new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
                driver.Heading = 312.3239f;
                driver.Health = 100;
                driver.SetIntoVehicle(police, VehicleSeat.Driver);
                Function.Call(Hash.SET_DRIVER_ABILITY, driver, 100f);
                Function.Call(Hash.TASK_VEHICLE_DRIVE_WANDER, driver, police, 20f, 447);
                // The three passengers sit in the front passenger seat and the two rear seats.
                // They are the prisoners: if any of them dies, the job fails further down.
                Ped passenger = World.CreatePed(2073775040, new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
                passenger.Health = 100;
                passenger.SetIntoVehicle(police, VehicleSeat.Passenger);
                Ped passenger2 = World.CreatePed(2073775040, new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
                passenger2.Health = 100;
                passenger2.SetIntoVehicle(police, VehicleSeat.LeftRear);
                Ped passenger3 = World.CreatePed(-1313105063, new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
                passenger3.Health = 100;
                passenger3.SetIntoVehicle(police, VehicleSeat.RightRear);
                // Every pass ticks and yields first. The 80-unit and 10-unit flags are measured to
                // the driver rather than to the bus, so they follow him even after he leaves the
                // vehicle.
                while (black == true)
                {
                    TickWhile();
                    Wait(5);
                    var distance = Game.Player.Character.Position.DistanceTo(driver.Position) < 80;
                    var distance2 = Game.Player.Character.Position.DistanceTo(driver.Position) < 10;
                    // All of the rest of the loop body depends on this check, including the death
                    // checks, the hostage and driver-dead checks, the prisoner check and the
                    // lose-the-cops loop. Beyond 80 units from the driver, a pass only ticks and
                    // waits.
                    if (distance == true)
                    {
                        // Death handling runs only while the player is within 80 units of the
                        // driver. The cleanup inside first waits until the player is more than
                        // 130 units from that same driver.
                        if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                            Globals.progress = 0;
                            policeblip.Remove();
                            // Following a death near the bus, the cleanup waits until the player
                            // is more than 130 units from the driver. It then clears peds and
                            // vehicles within 40 units of him.
                            float Pdistance = WaitUntilPlayerIsFartherThan(driver, 130.0F);
                            if (Pdistance > 130.0F)
                            {
                                black = false;
                                black2 = false;
                                // The driver's current position is the centre of both the ped and
                                // vehicle cleanup, so it covers the bus only while he is still
                                // within 40 units of it.
                                Vector3 driverPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, driver, 0, 0, 0);
                                Ped[] nearbyPeds = World.GetNearbyPeds(driverPos, 40);
                                foreach (Ped ped in nearbyPeds)
                                {
                                    ped.Kill();
                                    ped.Delete();
                                }
                                Vehicle[] nearbyCars = World.GetNearbyVehicles(driverPos, 40);
                                foreach (Vehicle car in nearbyCars)
                                {
                                    car.Delete();
                                }
                                break;
                            }
                        }
            
                        GTA.UI.ShowSubtitle("Catch up with the ~y~Prison Bus.", 5000);
                        if (distance2 == true)
                        {
                            if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                            {
                                Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                                Wait(500);
                                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                                Globals.progress = 0;
                                policeblip.Remove();
                                float Pdistance = Game.Player.Character.Position.DistanceTo(driver.Position);
                                if (Pdistance > 130.0F)
                                {
                                    black = false;
                                    black2 = false;
                                    Vector3 driverPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, driver, 0, 0, 0);
                                    Ped[] nearbyPeds = World.GetNearbyPeds(driverPos, 40);
                                    foreach (Ped ped in nearbyPeds)
                                    {
                                        ped.Kill();
                                        ped.Delete();
                                    }
                                    Vehicle[] nearbyCars = World.GetNearbyVehicles(driverPos, 40);
                                    foreach (Vehicle car in nearbyCars)
                                    {
                                        car.Delete();
                                    }
                                    break;
                                }
                            }
                        }
                        GTA.UI.ShowSubtitle("Take out the ~b~driver ~w~or take him hostage.", 5000);
                        // Aiming freely at the driver starts the hostage sequence. Its six
                        // two-second waits block the loop for about 12 seconds, and no death or
                        // prisoner check runs during that time.
                        if (Function.Call<bool>(Hash.IS_PLAYER_FREE_AIMING_AT_ENTITY, Game.Player, driver)) // IF PLAYER AIMS AT THE DRIVER TAKE HOSTAGE
                        {
                            // AlwaysKeepTask and BlockPermanentEvents keep the driver on the
                            // scripted leave-and-kneel tasks instead of reacting to the player's
                            // weapon.
                            driver.AlwaysKeepTask = true;
                            driver.BlockPermanentEvents = true;
                            driver.Task.LeaveVehicle(police, false);
                            Wait(2000);
                            // The stand-to-kneel clip plays for 2000 ms, matching the wait that
                            // follows. The kneel loop then uses duration -1, so it keeps playing
                            // until another task replaces it.
                            driver.Task.PlayAnimation("misstrevor1", "ortega_stand_to_kneel_ort", 1, 2000, true, 1);
                            Wait(2000);
                            driver.Task.PlayAnimation("misstrevor1", "ortega_kneel_loop_ort", 1, -1, true, 1);
                            driver.AlwaysKeepTask = true;
                            // Each passenger is locked to scripted tasks in the same way before
                            // leaving. The passengers then leave one at a time, two seconds apart,
                            // and each flees from the player's character.
                            passenger.AlwaysKeepTask = true;
                            passenger.BlockPermanentEvents = true;
                            passenger2.AlwaysKeepTask = true;
                            passenger2.BlockPermanentEvents = true;
                            passenger3.AlwaysKeepTask = true;
                            passenger3.BlockPermanentEvents = true;
                            passenger.Task.LeaveVehicle(police, false);
                            Wait(2000);
                            Function.Call(Hash.TASK_REACT_AND_FLEE_PED, passenger, Game.Player.Character);
                            passenger2.Task.LeaveVehicle(police, false);
                            Wait(2000);
                            Function.Call(Hash.TASK_REACT_AND_FLEE_PED, passenger2, Game.Player.Character);
                            passenger3.Task.LeaveVehicle(police, false);
                            Wait(2000);
                            Function.Call(Hash.TASK_REACT_AND_FLEE_PED, passenger3, Game.Player.Character);
                            // The three-star wanted level is applied only once all three
                            // passengers have been sent fleeing, so the lose-the-cops loop entered
                            // below has police to lose.
                            Game.Player.IgnoredByPolice = false;
                            Game.MaxWantedLevel = 5;
                            Game.Player.WantedLevel = 3;
                            Wait(2000);
                            GTA.UI.ShowSubtitle("Great, the ~g~prisoners ~w~are fleeing. Leave the ~y~area ~w~and lose the Cops.", 5000);
                            // Exists is checked first because the driver-dead block in the same
                            // pass may already have removed the blip.
                            if (policeblip.Exists())
                            {
                                policeblip.Remove();
                            }
                            // Setting black2 sends this same pass into the lose-the-cops loop
                            // further down.
                            black2 = true;
                        }
                        // If the driver is killed instead, the same passenger release runs without
                        // the hostage animations. The wanted level is set first here, and its four
                        // two-second waits block the loop for about 8 seconds.
                        if (driver.IsDead == true)
                        {
                            Game.Player.IgnoredByPolice = false;
                            Game.MaxWantedLevel = 5;
                            Game.Player.WantedLevel = 3;
                            passenger.AlwaysKeepTask = true;
                            passenger.BlockPermanentEvents = true;
                            passenger2.AlwaysKeepTask = true;
                            passenger2.BlockPermanentEvents = true;
                            passenger3.AlwaysKeepTask = true;
                            passenger3.BlockPermanentEvents = true;
                            passenger.Task.LeaveVehicle(police, false);
                            Wait(2000);
                            Function.Call(Hash.TASK_REACT_AND_FLEE_PED, passenger, Game.Player.Character);
                            passenger2.Task.LeaveVehicle(police, false);
                            Wait(2000);
                            Function.Call(Hash.TASK_REACT_AND_FLEE_PED, passenger2, Game.Player.Character);
                            passenger3.Task.LeaveVehicle(police, false);
                            Wait(2000);
                            Function.Call(Hash.TASK_REACT_AND_FLEE_PED, passenger3, Game.Player.Character);
                            Wait(2000);
                            GTA.UI.ShowSubtitle("Great, the ~g~prisoners ~w~are fleeing. Leave the ~y~area ~w~and lose the Cops.", 5000);
                            if (policeblip.Exists())
                            {
                                policeblip.Remove();
                            }
                            black2 = true;
                        }
                        // Any one of the three prisoners being dead fails the job. The check runs
                        // on every pass within 80 units of the driver, including after they have
                        // fled.
                        if (passenger.IsDead == true || passenger2.IsDead == true || passenger3.IsDead == true) //If A Prisoner Died Fail The Job
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1); // SOUND ID -1 on FRONTEND STREAM!
                            GTA.UI.Notify("~b~Job: ~w~Job failed. A prisoner died.");
                            // Progress is set to 0 before the wait below, so later calls of
                            // PrisonBus do nothing until progress is set again.
                            Globals.progress = 0;
                            policeblip.Remove();
                            // This fail loop keeps ticking until the player is more than 130 units
                            // from the driver. It then clears peds and vehicles within 40 units
                            // and ends both phase 2 loops.
                            while (black == true)
                            {
                                TickWhile();
                                Wait(5);
                                float Pdistance = Game.Player.Character.Position.DistanceTo(driver.Position);
                                if (Pdistance > 130.0F)
                                {
                                    black = false;
                                    black2 = false;
                                    Vector3 driverPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, driver, 0, 0, 0);
                                    Ped[] nearbyPeds = World.GetNearbyPeds(driverPos, 40);
                                    foreach (Ped ped in nearbyPeds)
                                    {
                                        ped.Kill();
                                        ped.Delete();
                                    }
                                    Vehicle[] nearbyCars = World.GetNearbyVehicles(driverPos, 40);
                                    foreach (Vehicle car in nearbyCars)
                                    {
                                        car.Delete();
                                    }
                                    break;
                                }
                            }
                        }
                        // The lose-the-cops loop runs until the wanted level reaches zero or the
                        // player dies. While it runs, the outer checks, including the 80-unit
                        // gate, are not re-evaluated.
                        while (black2 == true)
                        {
                            if (Game.Player.IsDead) //If Player Is Killed Stop The Music
                            {
                                Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                                Wait(500);
                                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                                Globals.progress = 0;
                                policeblip.Remove();
                                // A death here uses the same 130-unit wait and the same 40-unit
                                // cleanup around the driver as the approach death path.
                                float Pdistance = WaitUntilPlayerIsFartherThan(driver, 130.0F);
                                if (Pdistance > 130.0F)
                                {
                                    black = false;
                                    black2 = false;
                                    Vector3 driverPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, driver, 0, 0, 0);
                                    Ped[] nearbyPeds = World.GetNearbyPeds(driverPos, 40);
                                    foreach (Ped ped in nearbyPeds)
                                    {
                                        ped.Kill();
                                        ped.Delete();
                                    }
                                    Vehicle[] nearbyCars = World.GetNearbyVehicles(driverPos, 40);
                                    foreach (Vehicle car in nearbyCars)
                                    {
                                        car.Delete();
                                    }
                                    break;
                                }
                            }
                            TickWhile();
                            Wait(5);
                            // Reaching zero stars is the pass condition for the whole job: the
                            // music stops, the reward is paid, and the state is reset.
                            if (Game.Player.WantedLevel < 1) //Actual Lose The Cops Loop
                            {
                                Function.Call(Hash.PREPARE_MUSIC_EVENT, "FHPRA_STOP");
                                Wait(500);
                                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FHPRA_STOP");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_START");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "FHPRA_STOP");
                                // Next(1000, 10000) gives a payout from 1000 to 9999. For example,
                                // 4200 appears in the notification as "$4200" and is added to
                                // Game.Player.Money.
                                int money = new Random().Next(1000, 10000);
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                                NativeUI.BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", NativeUI.HudColor.HUD_COLOUR_BLACK, NativeUI.HudColor.HUD_COLOUR_YELLOW, 5000);
                                // The three-second wait lets the JOB PASSED shard show before the
                                // payout notification appears.
                                Wait(3000);
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1); // SOUND ID -1 on FRONTEND STREAM!
                                GTA.UI.Notify("~b~Job: ~w~Job complete. $" + money.ToString() + " has been deposited in to your bank account.");
                                Game.Player.Money = Game.Player.Money + money;
                                // Progress 0 together with clearing black and black2 ends both the
                                // lose-the-cops loop and the outer bus loop on their next checks,
                                // so no break is needed here.
                                Globals.progress = 0;
                                black = false;
                                black2 = false;
                                // This cleanup is centred on the bus rather than on the driver. It
                                // deletes the peds and vehicles found within 50 units of the bus's
                                // current position.
                                Vector3 policePos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, police, 0, 0, 0);
                                Ped[] nearbyPeds = World.GetNearbyPeds(policePos, 50);
                                foreach (Ped ped in nearbyPeds)
                                {
                                    ped.Delete();
                                }
                                Vehicle[] nearbyCars = World.GetNearbyVehicles(policePos, 50);
                                foreach (Vehicle car in nearbyCars)
                                {
                                    car.Delete();
                                }
                            }
                        }
                    }
                }
            }
        }
    }
}
