/*
 * Runs a heist mission as one loop that blocks the script thread until the player dies or delivers
 * the goods. Each pass draws the counter bar, strips blips from dead guards, counts packages whose
 * objects have vanished, checks for death, and then tests the shared progress field in a row of
 * separate if blocks. Because of that order, a stage that advances can be handled again on the
 * same pass. Stage 0 spawns the crew, helicopter, packages and blips; stage 1 waits for all three
 * packages; stage 2 waits for the wanted level to clear; stage 3 handles delivery, a cutscene and
 * the payout. The guards, pickups, their blips, the route blip, the bar, Value and the black flags
 * are fields shared with the rest of the class, and both exits clear the flags and the stage
 * before the loop ends.
 */
using System;
using System.Windows.Forms;
using System.Linq;
using System.Collections.Generic;
using System.Drawing;
using GTA;
using GTA.Math;
using GTA.Native;
using Control = GTA.Control;
using System.Net.Sockets;
using System.Media;
using NativeUI;

namespace Gestures
{
    public partial class Gestures : Script
    {


        /// <summary>
        /// Runs the whole yacht mission as one blocking loop on the script thread. Each pass waits
        /// about 5 ms. The method returns only through one of the two break statements: when the
        /// player dies, or after the delivery cutscene and payout.
        /// </summary>
        public void Yacht()
        {
            // Setting the flag before the loop makes the while condition hold on entry. Both exits
            // below clear it again just before their break, so it reads false whenever Yacht has
            // returned.
            black = true;
            // The condition is read again at the top of every pass, so the loop would also stop at
            // the next pass if the flag were cleared without a break.
            while (black == true)
            {
                // The pool is drawn only from stage 1 on. During stage 0 the setup branch below
                // builds the bar for this run.
                if (progress >= 1)
                {
                    // The pool is drawn once per pass, so the COKE bar stays on screen only while
                    // this loop keeps running and calling Draw.
                    myPool.Draw();
                }

                // TickWhile runs once per pass, before the wait, so it keeps pace with the mission
                // checks below rather than with the game's own tick.
                TickWhile();
                // The wait yields to the game for a frame or more. Every check after it therefore
                // sees the world as it stands after that yield, including peds that died and
                // pickups that were collected in the meantime.
                Wait(5);

                // A dead guard loses its red blip. The Exists check keeps later passes from
                // removing the same blip twice.
                if (g1 != null)
                {
                    if (g1.IsDead == true)
                    {
                        if (g1.CurrentBlip.Exists())
                        {
                            // Only the blip goes. The dead ped stays in the world until one of the
                            // area sweeps at an exit deletes it.
                            g1.CurrentBlip.Remove();
                        }
                    }
                }

                // The same check repeats for each guard field in turn. Each block touches only its
                // own guard, so their order does not matter, and a null field, such as a guard
                // this setup never assigns, is simply passed over.
                if (g2 != null)
                {
                    if (g2.IsDead == true)
                    {
                        if (g2.CurrentBlip.Exists())
                        {
                            g2.CurrentBlip.Remove();
                        }
                    }
                }

                if (g3 != null)
                {
                    if (g3.IsDead == true)
                    {
                        if (g3.CurrentBlip.Exists())
                        {
                            g3.CurrentBlip.Remove();
                        }
                    }
                }

                if (g4 != null)
                {
                    if (g4.IsDead == true)
                    {
                        if (g4.CurrentBlip.Exists())
                        {
                            g4.CurrentBlip.Remove();
                        }
                    }
                }

                if (g5 != null)
                {
                    if (g5.IsDead == true)
                    {
                        if (g5.CurrentBlip.Exists())
                        {
                            g5.CurrentBlip.Remove();
                        }
                    }
                }

                if (g6 != null)
                {
                    if (g6.IsDead == true)
                    {
                        if (g6.CurrentBlip.Exists())
                        {
                            g6.CurrentBlip.Remove();
                        }
                    }
                }

                if (g7 != null)
                {
                    if (g7.IsDead == true)
                    {
                        if (g7.CurrentBlip.Exists())
                        {
                            g7.CurrentBlip.Remove();
                        }
                    }
                }

                if (g8 != null)
                {
                    if (g8.IsDead == true)
                    {
                        if (g8.CurrentBlip.Exists())
                        {
                            g8.CurrentBlip.Remove();
                        }
                    }
                }

                if (g9 != null)
                {
                    if (g9.IsDead == true)
                    {
                        if (g9.CurrentBlip.Exists())
                        {
                            g9.CurrentBlip.Remove();
                        }
                    }
                }

                if (g10 != null)
                {
                    if (g10.IsDead == true)
                    {
                        if (g10.CurrentBlip.Exists())
                        {
                            g10.CurrentBlip.Remove();
                        }
                    }
                }

                if (g11 != null)
                {
                    if (g11.IsDead == true)
                    {
                        if (g11.CurrentBlip.Exists())
                        {
                            g11.CurrentBlip.Remove();
                        }
                    }
                }

                if (g12 != null)
                {
                    if (g12.IsDead == true)
                    {
                        if (g12.CurrentBlip.Exists())
                        {
                            g12.CurrentBlip.Remove();
                        }
                    }
                }

                if (g13 != null)
                {
                    if (g13.IsDead == true)
                    {
                        if (g13.CurrentBlip.Exists())
                        {
                            g13.CurrentBlip.Remove();
                        }
                    }
                }

                if (g14 != null)
                {
                    if (g14.IsDead == true)
                    {
                        if (g14.CurrentBlip.Exists())
                        {
                            g14.CurrentBlip.Remove();
                        }
                    }
                }

                if (g15 != null)
                {
                    if (g15.IsDead == true)
                    {
                        if (g15.CurrentBlip.Exists())
                        {
                            g15.CurrentBlip.Remove();
                        }
                    }
                }

                if (g16 != null)
                {
                    if (g16.IsDead == true)
                    {
                        if (g16.CurrentBlip.Exists())
                        {
                            g16.CurrentBlip.Remove();
                        }
                    }
                }

                if (g17 != null)
                {
                    if (g17.IsDead == true)
                    {
                        if (g17.CurrentBlip.Exists())
                        {
                            g17.CurrentBlip.Remove();
                        }
                    }
                }

                if (g18 != null)
                {
                    if (g18.IsDead == true)
                    {
                        if (g18.CurrentBlip.Exists())
                        {
                            g18.CurrentBlip.Remove();
                        }
                    }
                }

                if (g19 != null)
                {
                    if (g19.IsDead == true)
                    {
                        if (g19.CurrentBlip.Exists())
                        {
                            g19.CurrentBlip.Remove();
                        }
                    }
                }

                if (g20 != null)
                {
                    if (g20.IsDead == true)
                    {
                        if (g20.CurrentBlip.Exists())
                        {
                            g20.CurrentBlip.Remove();
                        }
                    }
                }

                if (g21 != null)
                {
                    if (g21.IsDead == true)
                    {
                        if (g21.CurrentBlip.Exists())
                        {
                            g21.CurrentBlip.Remove();
                        }
                    }
                }

                // A package counts as taken as soon as its object stops existing. The code does
                // not tell collection apart from any other way the object might vanish, so both
                // count the same.
                if (pickup != null)
                {
                    if (!(pickup.ObjectExists()))
                    {
                        // The blip is checked for null before Exists because the blip fields are
                        // assigned only at the very end of setup, after all three pickups have
                        // been created.
                        if (pickupblip != null)
                        {
                            if (pickupblip.Exists())
                            {
                                pickupblip.Remove();

                                // The pickup's blip doubles as an "already counted" flag. Removing
                                // it here means this branch can raise Value only once per package.
                                // For example, collecting the second package takes Value from 1 to
                                // 2, and the bar then reads "2/3".
                                Value++;

                                // The counter bar is rebuilt instead of edited. The old one is
                                // removed first so the pool never holds two COKE bars at once.
                                myPool.Remove(myTextBar);

                                // The total of 3 is fixed text that matches the three pickups.
                                // Each pickup can add one only once, so a full run moves the bar
                                // through 1/3 and 2/3 to 3/3.
                                myTextBar = new TextTimerBar("COKE:", Value.ToString() + "/3");
                                myPool.Add(myTextBar);

                            }
                        }

                    }
                }

                // Each package has its own pickup and blip pair. This lets them be collected in
                // any order: the count depends on how many are gone, not on which ones.
                if (pickup2 != null)
                {
                    if (!(pickup2.ObjectExists()))
                    {
                        if (pickupblip2 != null)
                        {
                            if (pickupblip2.Exists())
                            {
                                pickupblip2.Remove();

                                // Same once-only counting as the first package, gated on
                                // pickupblip2 still existing.
                                Value++;

                                myPool.Remove(myTextBar);

                                myTextBar = new TextTimerBar("COKE:", Value.ToString() + "/3");
                                myPool.Add(myTextBar);
                            }
                        }

                    }
                }

                if (pickup3 != null)
                {
                    if (!(pickup3.ObjectExists()))
                    {
                        if (pickupblip3 != null)
                        {
                            if (pickupblip3.Exists())
                            {
                                pickupblip3.Remove();

                                // Same once-only counting as the first package, gated on
                                // pickupblip3 still existing.
                                Value++;

                                myPool.Remove(myTextBar);

                                myTextBar = new TextTimerBar("COKE:", Value.ToString() + "/3");
                                myPool.Add(myTextBar);
                            }
                        }
                    }
                }

                // The death check comes before the stage branches, so a dead player can never
                // advance the mission on the same pass. All mission state is reset here, and the
                // break leaves the loop.
                if (Game.Player.Character.IsDead)
                {                    
                    // Clearing these flags ends this loop and the loops keyed on the other two
                    // flags.
                    black = false;
                    black2 = false;
                    black3 = false;

                    // Both the global and the local stage are reset so the next start runs the
                    // stage 0 setup again.
                    Globals.progress = 0;

                    progress = 0;

                    if (progress >= 2)
                    {
                        myPool.Remove(myTextBar);
                    }

                    // The pickup blips are removed here as well. On the next run, the counting
                    // code runs before setup on the first pass, and with these blips gone the old,
                    // vanished pickups find no blip to count against.
                    if (pickupblip != null)
                    {
                        if (pickupblip.Exists())
                        {
                            pickupblip.Remove();
                        }
                    }

                    if (pickupblip2 != null)
                    {
                        if (pickupblip2.Exists())
                        {
                            pickupblip2.Remove();
                        }
                    }

                    if (pickupblip3 != null)
                    {
                        if (pickupblip3.Exists())
                        {
                            pickupblip3.Remove();
                        }
                    }

                    // Any package still lying in the world is deleted, so it cannot be picked up
                    // once the mission has ended.
                    if (pickup != null)
                    {
                        if (pickup.ObjectExists())
                        {
                            pickup.Delete();
                        }
                    }

                    if (pickup2 != null)
                    {
                        if (pickup2.ObjectExists())
                        {
                            pickup2.Delete();
                        }
                    }

                    if (pickup3 != null)
                    {
                        if (pickup3.ObjectExists())
                        {
                            pickup3.Delete();
                        }
                    }

                    // Guard blips are removed whether the guard is alive or dead. The guards
                    // themselves are removed by the ped sweep around the yacht further down.
                    if (g1 != null)
                    {
                        if (g1.CurrentBlip.Exists())
                        {
                            g1.CurrentBlip.Remove();
                        }
                    }

                    if (g2 != null)
                    {
                        if (g2.CurrentBlip.Exists())
                        {
                            g2.CurrentBlip.Remove();
                        }
                    }

                    if (g3 != null)
                    {
                        if (g3.CurrentBlip.Exists())
                        {
                            g3.CurrentBlip.Remove();
                        }
                    }

                    if (g4 != null)
                    {
                        if (g4.CurrentBlip.Exists())
                        {
                            g4.CurrentBlip.Remove();
                        }
                    }

                    if (g5 != null)
                    {
                        if (g5.CurrentBlip.Exists())
                        {
                            g5.CurrentBlip.Remove();
                        }
                    }

                    if (g6 != null)
                    {
                        if (g6.CurrentBlip.Exists())
                        {
                            g6.CurrentBlip.Remove();
                        }
                    }

                    if (g7 != null)
                    {
                        if (g7.CurrentBlip.Exists())
                        {
                            g7.CurrentBlip.Remove();
                        }
                    }

                    if (g8 != null)
                    {
                        if (g8.CurrentBlip.Exists())
                        {
                            g8.CurrentBlip.Remove();
                        }
                    }

                    if (g9 != null)
                    {
                        if (g9.CurrentBlip.Exists())
                        {
                            g9.CurrentBlip.Remove();
                        }
                    }

                    if (g10 != null)
                    {
                        if (g10.CurrentBlip.Exists())
                        {
                            g10.CurrentBlip.Remove();
                        }
                    }

                    if (g11 != null)
                    {
                        if (g11.CurrentBlip.Exists())
                        {
                            g11.CurrentBlip.Remove();
                        }
                    }

                    if (g12 != null)
                    {
                        if (g12.CurrentBlip.Exists())
                        {
                            g12.CurrentBlip.Remove();
                        }
                    }

                    if (g13 != null)
                    {
                        if (g13.CurrentBlip.Exists())
                        {
                            g13.CurrentBlip.Remove();
                        }
                    }

                    if (g14 != null)
                    {
                        if (g14.CurrentBlip.Exists())
                        {
                            g14.CurrentBlip.Remove();
                        }
                    }

                    if (g15 != null)
                    {
                        if (g15.CurrentBlip.Exists())
                        {
                            g15.CurrentBlip.Remove();
                        }
                    }

                    if (g16 != null)
                    {
                        if (g16.CurrentBlip.Exists())
                        {
                            g16.CurrentBlip.Remove();
                        }
                    }

                    if (g17 != null)
                    {
                        if (g17.CurrentBlip.Exists())
                        {
                            g17.CurrentBlip.Remove();
                        }
                    }

                    if (g18 != null)
                    {
                        if (g18.CurrentBlip.Exists())
                        {
                            g18.CurrentBlip.Remove();
                        }
                    }

                    if (g19 != null)
                    {
                        if (g19.CurrentBlip.Exists())
                        {
                            g19.CurrentBlip.Remove();
                        }
                    }

                    if (g20 != null)
                    {
                        if (g20.CurrentBlip.Exists())
                        {
                            g20.CurrentBlip.Remove();
                        }
                    }

                    if (g21 != null)
                    {
                        if (g21.CurrentBlip.Exists())
                        {
                            g21.CurrentBlip.Remove();
                        }
                    }

                    // The stop event is prepared, given 500 ms, and then triggered. Both the start
                    // and stop events are then cancelled so neither stays queued.
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "RAMPAGE_1_STOP");
                    Wait(500);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "RAMPAGE_1_STOP");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "RAMPAGE_1_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "RAMPAGE_1_STOP");

                    // tblip holds either the yacht route blip or the warehouse blip, depending on
                    // how far the run got, so this one removal covers both cases.
                    if (tblip != null)
                    {
                        if (tblip.Exists())
                        {
                            tblip.Remove();
                        }
                    }

                    Globals.progress = 0;

                    black2 = false;
                    black = false;

                    // Deletes every ped within 80 units of the yacht. This is a wider radius than
                    // the 50 used at setup, so guards and cowering peds near the deck are covered.
                    var peds = World.GetNearbyPeds(new Vector3(-2046.4f, -1031f, 2.5f), 80);
                    // Deletion walks the array that GetNearbyPeds returned. Deleting one ped does
                    // not change which of the others are visited.
                    for (int i = 0; i < peds.Length; i++)
                    {
                        peds[i].Delete();
                    }

                    // Removes vehicles near the helipad, including the spawned Buzzard.
                    foreach (var v in World.GetNearbyVehicles(new Vector3(-2044.1f, -1031.4f, 11.8f), 20))
                    {
                        v.Delete();
                    }

                    progress = 0;

                    // The break leaves Yacht at once. None of the stage branches run on the pass
                    // where death was detected.
                    break;
                }

                // One-time setup. It always ends by setting progress to 1, so it runs once per
                // mission start.
                if (progress == 0)
                {
                    // Value is reset before the bar is built so a new run shows "0/3".
                    Value = 0;

                    // The one-second waits space the sound, the shard, the music prepare and the
                    // music trigger apart.
                    Wait(1000);

                    // The sound id of -1 plays the sound without keeping a handle to it, so this
                    // code never stops it.
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                    // The shard is drawn by NativeUI's BigMessageThread rather than by this loop,
                    // so it keeps showing for its 5000 ms through the waits that follow.
                    NativeUI.BigMessageThread.MessageInstance.ShowSimpleShard("Heist", "Steal the coke from the yacht.", 5000);

                    Wait(1000);
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "RAMPAGE_1_START");

                    Wait(1000);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "RAMPAGE_1_START");

                    // The briefing goes out through the class's picture-notification helper, and
                    // the phone text tone plays straight after it.
                    SendPictureNotification("Stick up some frat boy dealers on a yacht off the coast near Del Perro. Come at them from air and sea, then bring their product to Ron.", "CHAR_TREVOR", 0, 1, "Trevor", "");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

                    // Clears any bar an earlier run may have left in the pool before this run's
                    // bar goes in.
                    myPool.Remove(myTextBar);

                    myTextBar = new TextTimerBar("COKE:", Value.ToString() + "/3");
                    myPool.Add(myTextBar);

                    // Loads the yacht map data before any guards or pickups are placed on it.
                    Function.Call(Hash.REQUEST_IPL, "hei_yacht_heist");
                    Function.Call(Hash.REQUEST_IPL, "smboat");
                    Function.Call(Hash.REQUEST_IPL, "smboat_lod");
                    Function.Call(Hash.REQUEST_IPL, "hei_yacht_heist_enginrm");
                    Function.Call(Hash.REQUEST_IPL, "hei_yacht_heist_Lounge");
                    Function.Call(Hash.REQUEST_IPL, "hei_yacht_heist_Bridge");
                    Function.Call(Hash.REQUEST_IPL, "hei_yacht_heist_Bar");
                    Function.Call(Hash.REQUEST_IPL, "hei_yacht_heist_Bedrm");
                    Function.Call(Hash.REQUEST_IPL, "hei_yacht_heist_DistantLights");
                    Function.Call(Hash.REQUEST_IPL, "hei_yacht_heist_LODLights");
                    // smboat and smboat_lod are requested above and removed here within the same
                    // pass, so after setup they end up unloaded while the hei_yacht_heist parts
                    // stay loaded.
                    Function.Call(Hash.REMOVE_IPL, "smboat");
                    Function.Call(Hash.REMOVE_IPL, "smboat_lod");

                    // Route blip to the yacht. It is removed once all three packages are gone and
                    // later replaced by the warehouse blip.
                    tblip = World.CreateBlip(new Vector3(-2018f, -1039f, 2f));
                    // Only this blip carries the yacht sprite. The warehouse blip made in stage 2
                    // keeps the default sprite.
                    tblip.Sprite = BlipSprite.Yacht;
                    tblip.Color = BlipColor.Green;
                    tblip.Name = $"Yacht";
                    tblip.ShowRoute = true;

                    // Every guard is put into this one relationship group so they all treat the
                    // player the same way.
                    int relationshipGroup = Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");

                    // Clears peds and vehicles left in the area before spawning, so a repeated run
                    // does not stack a second crew on the deck.
                    var peds = World.GetNearbyPeds(new Vector3(-2046.4f, -1031f, 2.5f), 50);
                    for (int i = 0; i < peds.Length; i++)
                    {
                        peds[i].Delete();
                    }

                    // The vehicle sweep is centred on the helipad spot that the Buzzard takes just
                    // below, so a leftover vehicle there is removed before the new one is placed.
                    foreach (var v in World.GetNearbyVehicles(new Vector3(-2044.1f, -1031.4f, 11.8f), 20))
                    {
                        v.Delete();
                    }

                    // Blocks until the helicopter model is loaded. This loop has no timeout.
                    new Model(VehicleHash.Buzzard2).Request();
                    while (!new Model(VehicleHash.Buzzard2).IsLoaded) Wait(50);

                    // The helicopter is held only in a local, not a field. It is never tracked
                    // again, and the helipad vehicle sweeps at either exit are what remove it.
                    var heli = World.CreateVehicle(VehicleHash.Buzzard2, new Vector3(-2044.1f, -1031.479f, 11.8833f), 46.1092f);

                    // The guards start at g2. Every guard block follows the same pattern: model,
                    // position, heading, health, weapon, relationship group, and then a red
                    // short-range blip. The models are given as raw hashes.
                    g2 = World.CreatePed(new Model(-1872961334), new Vector3(-2043.4f, -1031.6f, 2.58f));
                    g2.Heading = 70f;
                    g2.Health = 100;
                    // Each guard gets 9999 rounds and has the weapon equipped at once. Health is
                    // set to 100.
                    g2.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_sawnoffshotgun"), 9999, true, false);
                    // The group is set only by the hash of its name. This code creates no group
                    // and sets no relations for it.
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g2, relationshipGroup);
                    // AddBlip attaches the blip to the ped, so CurrentBlip can be read straight
                    // back and the blip follows the guard as it moves.
                    g2.AddBlip();
                    g2.CurrentBlip.Color = BlipColor.Red;
                    // A scale of 0.52 makes the guard blips smaller than the 0.6 used for the
                    // package blips, so the packages stand out on the map.
                    g2.CurrentBlip.Scale = 0.52f;
                    // Short-range blips show on the minimap only when the player is nearby.
                    g2.CurrentBlip.IsShortRange = true;

                    // Guard heights run from 2.58 up to 11, which spreads the crew over several
                    // levels of the yacht.
                    g3 = World.CreatePed(new Model(663522487), new Vector3(-2034f, -1040f, 5f));
                    g3.Heading = 162f;
                    g3.Health = 100;
                    g3.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_microsmg"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g3, relationshipGroup);
                    g3.AddBlip();
                    g3.CurrentBlip.Color = BlipColor.Red;
                    g3.CurrentBlip.Scale = 0.52f;
                    g3.CurrentBlip.IsShortRange = true;

                    g4 = World.CreatePed(new Model(663522487), new Vector3(-2045f, -1023f, 5f));
                    g4.Heading = 69f;
                    g4.Health = 100;
                    g4.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_machinepistol"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g4, relationshipGroup);
                    g4.AddBlip();
                    g4.CurrentBlip.Color = BlipColor.Red;
                    g4.CurrentBlip.Scale = 0.52f;
                    g4.CurrentBlip.IsShortRange = true;

                    g5 = World.CreatePed(new Model(62440720), new Vector3(-2057f, -1034f, 5f));
                    g5.Heading = 162f;
                    g5.Health = 100;
                    g5.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_revolver_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g5, relationshipGroup);
                    g5.AddBlip();
                    g5.CurrentBlip.Color = BlipColor.Red;
                    g5.CurrentBlip.Scale = 0.52f;
                    g5.CurrentBlip.IsShortRange = true;

                    // Between guard blocks, only the model, position, heading and weapon change. A
                    // new guard needs a new block here and matching blocks in the per-pass and
                    // death-cleanup checks.
                    g6 = World.CreatePed(new Model(62440720), new Vector3(-2073f, -1018f, 5.8837f));
                    g6.Heading = 129f;
                    g6.Health = 100;
                    g6.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_combatpistol"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g6, relationshipGroup);
                    g6.AddBlip();
                    g6.CurrentBlip.Color = BlipColor.Red;
                    g6.CurrentBlip.Scale = 0.52f;
                    g6.CurrentBlip.IsShortRange = true;

                    g7 = World.CreatePed(new Model(846439045), new Vector3(-2082f, -1012.267f, 5.8841f));
                    g7.Heading = 153f;
                    g7.Health = 100;
                    g7.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_assaultrifle_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g7, relationshipGroup);
                    g7.AddBlip();
                    g7.CurrentBlip.Color = BlipColor.Red;
                    g7.CurrentBlip.Scale = 0.52f;
                    g7.CurrentBlip.IsShortRange = true;

                    g8 = World.CreatePed(new Model(-1872961334), new Vector3(-2086f, -1010f, 5.8841f));
                    g8.Heading = 338f;
                    g8.Health = 100;
                    g8.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_heavyshotgun"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g8, relationshipGroup);
                    g8.AddBlip();
                    g8.CurrentBlip.Color = BlipColor.Red;
                    g8.CurrentBlip.Scale = 0.52f;
                    g8.CurrentBlip.IsShortRange = true;

                    g9 = World.CreatePed(new Model(62440720), new Vector3(-2094f, -1010.136f, 5.8843f));
                    g9.Heading = 179f;
                    g9.Health = 100;
                    g9.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g9, relationshipGroup);
                    g9.AddBlip();
                    g9.CurrentBlip.Color = BlipColor.Red;
                    g9.CurrentBlip.Scale = 0.52f;
                    g9.CurrentBlip.IsShortRange = true;

                    g10 = World.CreatePed(new Model(846439045), new Vector3(-2107f, -1006.173f, 8.4811f));
                    g10.Heading = 334f;
                    g10.Health = 100;
                    g10.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_smg_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g10, relationshipGroup);
                    g10.AddBlip();
                    g10.CurrentBlip.Color = BlipColor.Red;
                    g10.CurrentBlip.Scale = 0.52f;
                    g10.CurrentBlip.IsShortRange = true;

                    g11 = World.CreatePed(new Model(-1872961334), new Vector3(-2102f, -1017f, 8.9717f));
                    g11.Heading = 33f;
                    g11.Health = 100;
                    g11.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_microsmg"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g11, relationshipGroup);
                    g11.AddBlip();
                    g11.CurrentBlip.Color = BlipColor.Red;
                    g11.CurrentBlip.Scale = 0.52f;
                    g11.CurrentBlip.IsShortRange = true;

                    g12 = World.CreatePed(new Model(663522487), new Vector3(-2088f, -1019f, 8.9805f));
                    g12.Heading = 327f;
                    g12.Health = 100;
                    g12.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_snspistol_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g12, relationshipGroup);
                    g12.AddBlip();
                    g12.CurrentBlip.Color = BlipColor.Red;
                    g12.CurrentBlip.Scale = 0.52f;
                    g12.CurrentBlip.IsShortRange = true;

                    g13 = World.CreatePed(new Model(663522487), new Vector3(-2090f, -1014.231f, 8.9691f));
                    g13.Heading = 200f;
                    g13.Health = 100;
                    g13.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pumpshotgun_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g13, relationshipGroup);
                    g13.AddBlip();
                    g13.CurrentBlip.Color = BlipColor.Red;
                    g13.CurrentBlip.Scale = 0.52f;
                    g13.CurrentBlip.IsShortRange = true;

                    g14 = World.CreatePed(new Model(62440720), new Vector3(-2079f, -1021f, 8.9715f));
                    g14.Heading = 55f;
                    g14.Health = 100;
                    g14.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_compactrifle"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g14, relationshipGroup);
                    g14.AddBlip();
                    g14.CurrentBlip.Color = BlipColor.Red;
                    g14.CurrentBlip.Scale = 0.52f;
                    g14.CurrentBlip.IsShortRange = true;

                    g15 = World.CreatePed(new Model(62440720), new Vector3(-2064f, -1031.139f, 8.9715f));
                    g15.Heading = 250f;
                    g15.Health = 100;
                    g15.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g15, relationshipGroup);
                    g15.AddBlip();
                    g15.CurrentBlip.Color = BlipColor.Red;
                    g15.CurrentBlip.Scale = 0.52f;
                    g15.CurrentBlip.IsShortRange = true;

                    g16 = World.CreatePed(new Model(846439045), new Vector3(-2052f, -1028.337f, 8f));
                    g16.Heading = 260f;
                    g16.Health = 100;
                    g16.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_smg_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g16, relationshipGroup);
                    g16.AddBlip();
                    g16.CurrentBlip.Color = BlipColor.Red;
                    g16.CurrentBlip.Scale = 0.52f;
                    g16.CurrentBlip.IsShortRange = true;

                    // The fields jump from g16 to g20 here. g1 and g17 to g19 are not assigned in
                    // this setup, and the null checks in the loop skip whichever of them are null.
                    g20 = World.CreatePed(new Model(846439045), new Vector3(-2049f, -1033f, 11f));
                    g20.Heading = 343f;
                    g20.Health = 100;
                    g20.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol50"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g20, relationshipGroup);
                    g20.AddBlip();
                    g20.CurrentBlip.Color = BlipColor.Red;
                    g20.CurrentBlip.Scale = 0.52f;
                    g20.CurrentBlip.IsShortRange = true;

                    g21 = World.CreatePed(new Model(62440720), new Vector3(-2054.12f, -1022.837f, 11f));
                    g21.Heading = 253f;
                    g21.Health = 100;
                    g21.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g21, relationshipGroup);
                    g21.AddBlip();
                    g21.CurrentBlip.Color = BlipColor.Red;
                    g21.CurrentBlip.Scale = 0.52f;
                    g21.CurrentBlip.IsShortRange = true;

                    // The three cowering peds live only in locals. They get no blip and no
                    // relationship group, so nothing later in the loop tracks them, and only the
                    // area sweeps remove them.
                    var g100 = World.CreatePed(PedHash.Stripper02SFY, new Vector3(-2053.995f, -1023.934f, 11.9076f));
                    g100.Heading = 191.0862f;
                    g100.Health = 100;
                    // The cower animation is started and then a cower task with no time limit.
                    // AlwaysKeepTask stops the peds from dropping the task on their own.
                    g100.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1.0F, -1, true, 1.0F);
                    g100.Task.Cower(-1);
                    g100.AlwaysKeepTask = true;

                    var g101 = World.CreatePed(PedHash.Stripper01SFY, new Vector3(-2055.229f, -1031.709f, 11.9076f));
                    g101.Heading = 30.0415f;
                    g101.Health = 100;
                    g101.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1.0F, -1, true, 1.0F);
                    g101.Task.Cower(-1);
                    g101.AlwaysKeepTask = true;

                    var g102 = World.CreatePed(PedHash.StripperLite, new Vector3(-2089.99f, -1015.271f, 8.9712f));
                    g102.Heading = 47.7019f;
                    g102.Health = 100;
                    g102.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1.0F, -1, true, 1.0F);
                    g102.Task.Cower(-1);
                    g102.AlwaysKeepTask = true;

                    // Applied to every ped that stays on the yacht so they keep their assigned
                    // tasks.
                    Function.Call(Hash.SET_PED_KEEP_TASK, g1, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g2, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g3, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g4, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g5, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g6, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g7, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g8, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g9, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g10, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g11, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g12, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g13, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g14, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g15, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g16, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g100, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g101, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g102, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g20, 50);
                    Function.Call(Hash.SET_PED_KEEP_TASK, g21, 50);

                    // One-second gaps between the pickup spawns. Setup spends about four seconds
                    // here before the blips appear.
                    Wait(1000);
                    // The last argument, 1000, is the pickup's value. The loop ignores it and
                    // counts packages only by their objects disappearing.
                    pickup = World.CreatePickup(PickupType.CustomScript, new Vector3(-2089.999f, -1013.923f, 5.8841f), new Model("prop_coke_block_01"), 1000);

                    Wait(1000);
                    pickup2 = World.CreatePickup(PickupType.CustomScript, new Vector3(-2078.844f, -1021.948f, 8.9715f), new Model("prop_coke_block_01"), 1000);

                    Wait(1000);
                    // The three packages sit at heights 5.88, 8.97 and 12.78, so collecting all of
                    // them takes the player across several levels of the yacht.
                    pickup3 = World.CreatePickup(PickupType.CustomScript, new Vector3(-2083.365f, -1017.796f, 12.7819f), new Model("prop_coke_block_01"), 1000);

                    Wait(1000);
                    // The blips sit at the pickup positions but are separate objects. They are
                    // removed by the counting code above when their pickup disappears.
                    pickupblip = World.CreateBlip(pickup.Position);
                    pickupblip.Sprite = BlipSprite.CratePickup;
                    pickupblip.Scale = 0.6f;
                    pickupblip.Name = "Coke";
                    pickupblip.Color = BlipColor.Green;

                    pickupblip2 = World.CreateBlip(pickup2.Position);
                    pickupblip2.Sprite = BlipSprite.CratePickup;
                    pickupblip2.Scale = 0.6f;
                    pickupblip2.Name = "Coke";
                    pickupblip2.Color = BlipColor.Green;

                    pickupblip3 = World.CreateBlip(pickup3.Position);
                    pickupblip3.Sprite = BlipSprite.CratePickup;
                    pickupblip3.Scale = 0.6f;
                    pickupblip3.Name = "Coke";
                    pickupblip3.Color = BlipColor.Green;

                    // From here on the stage branches below take over and setup never runs again
                    // in this loop.
                    progress = 1;
                }

                // On the pass where setup finishes, this branch runs straight after it, because
                // the stage checks are separate ifs tested in sequence.
                if (progress == 1)
                {
                    // Nearness to the first package, within 70 units, stands in for "on the
                    // yacht". The completion check below is reached only while the player is that
                    // close.
                    var distance = Game.Player.Character.Position.DistanceTo(pickup.Position) < 70f;
                    // True only when all three pickups are gone. Collecting one or two keeps the
                    // mission in stage 1.
                    var pickuplost = (!pickup.ObjectExists() && !pickup2.ObjectExists() && !pickup3.ObjectExists());

                    // Exactly one of the two subtitles is sent on each pass. Both last 5000 ms and
                    // are sent again every pass, so the text stays up for as long as its condition
                    // holds.
                    if (!(distance))
                    {
                        UI.ShowSubtitle("Get on board the ~y~Yacht.", 5000);
                    }

                    if (distance)
                    {
                        // ~g~ switches the text to green, ~w~ back to white and ~y~ to yellow.
                        UI.ShowSubtitle("Steal 3 bags of ~g~coke ~w~from the ~y~Yacht.", 5000);

                        if (pickuplost)
                        {

                            if (tblip != null)
                            {
                                if (tblip.Exists())
                                {
                                    tblip.Remove();
                                }
                            }

                            // Finishing the theft raises a 3-star wanted level, with the cap
                            // lifted to 5 so it can climb.
                            Game.Player.IgnoredByPolice = false;
                            Game.MaxWantedLevel = 5;
                            Game.Player.WantedLevel = 3;

                            // The stage 2 branch follows right after, so on this same pass it
                            // shows "Lose the Cops." because the wanted level was just set to 3.
                            progress = 2;
                        }
                    }
                }

                if (progress == 2)
                {
                    // !(WantedLevel < 1) means WantedLevel >= 1, so even one star keeps this
                    // subtitle showing.
                    if (!(Game.Player.WantedLevel < 1))
                    {
                        UI.ShowSubtitle("Lose the Cops.", 5000);
                    }

                    // The warehouse blip is made only once the wanted level reaches zero. A new
                    // blip is made each time the player returns here from stage 3.
                    if (Game.Player.WantedLevel < 1)
                    {
                        // This is the same point, (606, -404, 24), that stage 3 measures the
                        // delivery distance against.
                        tblip = World.CreateBlip(new Vector3(606f, -404f, 24f));
                        // Only colour, name and route are set, so this blip keeps the default
                        // sprite.
                        tblip.Color = BlipColor.Yellow;
                        tblip.Name = $"Warehouse";
                        tblip.ShowRoute = true;


                        // The stage 3 branch runs on this same pass, so its delivery subtitle
                        // replaces this stage's text at once.
                        progress = 3;
                    }

                }

                if (progress == 3)
                {

                    // Becoming wanted again removes the warehouse blip and sends the mission back
                    // to the "lose the cops" stage.
                    if (!(Game.Player.WantedLevel < 1))
                    {
                        if (tblip != null)
                        {
                            if (tblip.Exists())
                            {
                                tblip.Remove();
                            }
                        }

                        // Setting progress back to 2 does not leave this branch. The subtitle and
                        // distance test below still run on this pass, and the stage 2 branch,
                        // which sits above, is reached again only on the next pass.
                        progress = 2;
                    }

                    // Delivery counts within 10 units of the warehouse point.
                    var distance = Game.Player.Character.Position.DistanceTo(new Vector3(606f, -404f, 24f)) < 10f;


                    UI.ShowSubtitle("Deliver the ~g~coke ~w~to the ~y~warehouse.", 5000);

                    if (distance)
                    {

                        // Flags and stage are cleared before the cutscene so the loop exits at the
                        // break below.
                        black = false;

                        black2 = false;
                        black3 = false;
                        Globals.progress = 0;
                        progress = 0;

                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "RAMPAGE_1_STOP");
                        Wait(500);
                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "RAMPAGE_1_STOP");
                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "RAMPAGE_1_START");
                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "RAMPAGE_1_STOP");

                        if (tblip != null)
                        {
                            if (tblip.Exists())
                            {
                                tblip.Remove();
                            }
                        }

                        Wait(50);

                        // The counter bar is taken off the pool before the cutscene so it is not
                        // drawn over it.
                        myPool.Remove(myTextBar);

                        // The screen is black while nearby vehicles are deleted and the cutscene
                        // peds are spawned.
                        Game.FadeScreenOut(1000);
                        Wait(1000);

                        // Vehicles within 20 units of the warehouse point are deleted while the
                        // screen is dark, and that includes whatever the player drove there.
                        foreach (var v in World.GetNearbyVehicles(new Vector3(606f, -404f, 24f), 20))
                        {
                            v.Delete();
                        }

                        // The player model and the extra ped model are requested with a 10-second
                        // limit, but the two loops below wait with no limit.
                        var playerModel = Game.Player.Character.Model;
                        playerModel.Request(10000);
                        var extraModel = new Model(-1404353274);
                        extraModel.Request(10000);

                        while (!playerModel.IsLoaded)
                        {
                            Wait(50);
                        }

                        while (!extraModel.IsLoaded)
                        {
                            Wait(50);
                        }

                        // The player's outfit is saved before the cutscene and applied again after
                        // it starts.
                        saveOutfit(Game.Player.Character);


                        // All three extras are created from the model requested above, at the
                        // player's position, and are then made fully transparent with alpha 0.
                        cutscene1 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
                        cutscene2 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
                        cutscene3 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);

                        Function.Call(Hash.SET_ENTITY_ALPHA, cutscene1, 0, false);
                        Function.Call(Hash.SET_ENTITY_ALPHA, cutscene2, 0, false);
                        Function.Call(Hash.SET_ENTITY_ALPHA, cutscene3, 0, false);

                        Function.Call(Hash.REQUEST_CUTSCENE, "mph_nar_cok_ext");
                        // A fixed 1.5-second wait gives the cutscene time to load before entities
                        // are registered.
                        Wait(1500);

                        // Each extra is registered under its own handle, MP_2 to MP_4, and the
                        // player's own character fills MP_1. All four are registered with the
                        // player's model.
                        Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene1, "MP_2", 0, Game.Player.Character.Model, 64);
                        Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene2, "MP_3", 0, Game.Player.Character.Model, 64);
                        Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene3, "MP_4", 0, Game.Player.Character.Model, 64);
                        Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, Game.Player.Character, "MP_1", 0, Game.Player.Character.Model, 64);
                        Wait(250);

                        Function.Call(Hash.START_CUTSCENE, 8);
                        Wait(100);

                        // The saved outfit is applied right after the cutscene starts. The call is
                        // made twice.
                        setOutit(Game.Player.Character);
                        setOutit(Game.Player.Character);

                        // The fade-in starts only after START_CUTSCENE and the outfit calls, so
                        // those steps happen while the screen is still black.
                        Game.FadeScreenIn(1000);

                        // Blocks until the cutscene ends, polling every 50 ms with no time limit.
                        while (Function.Call<bool>(Hash.IS_CUTSCENE_PLAYING, 8))
                        {
                            Wait(50);
                        }

                        // The extras are deleted only after the cutscene has stopped playing,
                        // because they were registered as part of it.
                        cutscene1.Delete();
                        cutscene2.Delete();
                        cutscene3.Delete();

                        Wait(1000);


                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                        // The pass shard lasts 5000 ms. The 3000 ms wait after it lets most of the
                        // shard play before the payout sound and notice appear.
                        NativeUI.BigMessageThread.MessageInstance.ShowColoredShard("HEIST PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                        Wait(3000);

                        var rnd = new Random();
                        // The upper bound of Random.Next is exclusive, so the payout is between
                        // 50000 and 74999.
                        var tax = rnd.Next(50000, 75000);


                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                        // The amount goes into the text as a plain integer with no thousands
                        // separator, so a draw of 62418 reads "$62418".
                        UI.Notify("~w~Trevor deposited ~g~$" + tax.ToString() + " ~w~in to your account.");
                        // The same tax value is both shown and added to the player's money, so the
                        // notice always matches the change in balance.
                        Game.Player.Money += tax;

                        // The same yacht cleanup as on death: peds within 80 units and vehicles
                        // near the helipad are deleted before the loop ends.
                        var peds = World.GetNearbyPeds(new Vector3(-2046.455f, -1031.047f, 2.5848f), 80);
                        for (int i = 0; i < peds.Length; i++)
                        {
                            peds[i].Delete();
                        }

                        foreach (var v in World.GetNearbyVehicles(new Vector3(-2044.1f, -1031.479f, 11.8833f), 20))
                        {
                            v.Delete();
                        }

                        // This is the normal exit. The flags and stage were cleared at the start
                        // of delivery, and Yacht returns to its caller.
                        break;

                    }
                }
            }
        }

    }
}
