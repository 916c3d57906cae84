/*
 * Runs a heist mission as one blocking loop in the partial Gestures script. While the shared flag
 * black stays true, it calls TickWhile and Wait(5) on each pass, and the field progress picks
 * which stage block acts. Stage 0 spawns a black Benson with two gang peds at a distance from the
 * player. Stages 1 to 4 take the player through boarding the van, losing any wanted level and
 * driving to a fixed warehouse point; stage 5 plays a cutscene, pays a random reward and deletes
 * nearby entities. Each pass first checks for a wrecked van or a dead player; either case removes
 * blips, stops music, deletes nearby peds and vehicles and breaks out.
 */
using GTA;
using System;
using NativeUI;
using GTA.Native;
using System.Drawing;
using GTA.Math;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Xml.Linq;
using NAudio.Wave;
using NAudio.Wave.SampleProviders;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// The stage that runs is chosen by the current value of progress, so the van is only
        /// spawned when progress is 0 on entry. The method does not return until the mission passes
        /// or fails, because each Wait yields to the game and then resumes this same loop.
        /// </summary>
        public void SeriesWeed()
        {
            // Setting black is what keeps the loop alive; every exit path clears it, and the break
            // or return statements leave the loop at once instead of waiting for the while
            // condition to be tested again.
            black = true;
            while (black)
            {
                // TickWhile runs once per pass before any mission logic, and Wait(5) lets the game
                // advance between passes; the longer waits inside the stages hold up both of these
                // for their full length.
                TickWhile();
                Wait(5);
                // The wreck check needs progress of at least 1 because Van is only created at the
                // end of stage 0; once IsDriveable reads false the heist ends as failed.
                if (Van != null && (progress >= (1)))
                {
                    if(Van.IsDriveable == false)
                    {
                        // Clearing black ends the while condition, and progress and
                        // Globals.progress are zeroed so the next call to SeriesWeed starts again
                        // from setup.
                        black = false;
                        black2 = false;
                        black3 = false;
                        Globals.progress = (0);
                        progress = (0);
                        // Each blip is removed only when the entity is set and its blip still
                        // exists, since the per-pass check further down may already have removed
                        // the blip of a dead ped.
                        if (Van != null)
                        {
                            if (Van.CurrentBlip.Exists())
                            {
                                Van.CurrentBlip.Remove();
                            }
                        }
                        // Only g1 and g2 are assigned in this method; the null check lets this
                        // block pass over any of g1 to g21 that hold no ped.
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
                        // The stop event is prepared, triggered after a half-second wait, and then
                        // both the start and stop events are cancelled.
                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "PAP2_STOP");
                        Wait(500);
                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "PAP2_STOP");
                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "PAP2_START");
                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "PAP2_STOP");
                        // tblip is the warehouse blip made in stage 2; it can still be null if the
                        // van is wrecked before the player first loses the police, which is why it
                        // is null-checked.
                        if(tblip != null)
                        {
                            if (tblip.Exists())
                            {
                                tblip.Remove();
                            }
                        }
                        Globals.progress = (0);
                        black2 = false;
                        black = false;
                        // This cleanup is centred on the Globals coordinates picked in stage 0,
                        // deleting peds within 80 units and vehicles within 60 units of that
                        // point.
                        Ped[] nearbyPeds = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), (80));
                        for (int i = 0; i < nearbyPeds.Length; i++)
                        {
                            nearbyPeds[i].Delete();
                        }
                        foreach (Vehicle vehicle in World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), (60)))
                        {
                            vehicle.Delete();
                        }
                        progress = (0);
                        // Only this failure path plays the award sound and posts a notification;
                        // the player-death path below ends without a message.
                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                        UI.Notify("~b~Heist: ~w~Heist failed, the van was destroyed.");
                        // Without this break, the progress == 0 block further down would run in
                        // this same pass, because progress is already 0, and would spawn a new
                        // van.
                        break;
                    }
                }
                // Checked on every pass: a gang ped that has died loses its blip, so the map only
                // marks living ones; a living ped's blip is left in place.
                if (g1 != null)
                {
                    if (g1.IsDead)
                    {
                        if (g1.CurrentBlip.Exists())
                        {
                            g1.CurrentBlip.Remove();
                        }
                    }
                }
                if (g2 != null)
                {
                    if (g2.IsDead)
                    {
                        if (g2.CurrentBlip.Exists())
                        {
                            g2.CurrentBlip.Remove();
                        }
                    }
                }
                if (g3 != null)
                {
                    if (g3.IsDead)
                    {
                        if (g3.CurrentBlip.Exists())
                        {
                            g3.CurrentBlip.Remove();
                        }
                    }
                }
                if (g4 != null)
                {
                    if (g4.IsDead)
                    {
                        if (g4.CurrentBlip.Exists())
                        {
                            g4.CurrentBlip.Remove();
                        }
                    }
                }
                if (g5 != null)
                {
                    if (g5.IsDead)
                    {
                        if (g5.CurrentBlip.Exists())
                        {
                            g5.CurrentBlip.Remove();
                        }
                    }
                }
                if (g6 != null)
                {
                    if (g6.IsDead)
                    {
                        if (g6.CurrentBlip.Exists())
                        {
                            g6.CurrentBlip.Remove();
                        }
                    }
                }
                if (g7 != null)
                {
                    if (g7.IsDead)
                    {
                        if (g7.CurrentBlip.Exists())
                        {
                            g7.CurrentBlip.Remove();
                        }
                    }
                }
                if (g8 != null)
                {
                    if (g8.IsDead)
                    {
                        if (g8.CurrentBlip.Exists())
                        {
                            g8.CurrentBlip.Remove();
                        }
                    }
                }
                if (g9 != null)
                {
                    if (g9.IsDead)
                    {
                        if (g9.CurrentBlip.Exists())
                        {
                            g9.CurrentBlip.Remove();
                        }
                    }
                }
                if (g10 != null)
                {
                    if (g10.IsDead)
                    {
                        if (g10.CurrentBlip.Exists())
                        {
                            g10.CurrentBlip.Remove();
                        }
                    }
                }
                if (g11 != null)
                {
                    if (g11.IsDead)
                    {
                        if (g11.CurrentBlip.Exists())
                        {
                            g11.CurrentBlip.Remove();
                        }
                    }
                }
                if (g12 != null)
                {
                    if (g12.IsDead)
                    {
                        if (g12.CurrentBlip.Exists())
                        {
                            g12.CurrentBlip.Remove();
                        }
                    }
                }
                if (g13 != null)
                {
                    if (g13.IsDead)
                    {
                        if (g13.CurrentBlip.Exists())
                        {
                            g13.CurrentBlip.Remove();
                        }
                    }
                }
                if (g14 != null)
                {
                    if (g14.IsDead)
                    {
                        if (g14.CurrentBlip.Exists())
                        {
                            g14.CurrentBlip.Remove();
                        }
                    }
                }
                if (g15 != null)
                {
                    if (g15.IsDead)
                    {
                        if (g15.CurrentBlip.Exists())
                        {
                            g15.CurrentBlip.Remove();
                        }
                    }
                }
                if (g16 != null)
                {
                    if (g16.IsDead)
                    {
                        if (g16.CurrentBlip.Exists())
                        {
                            g16.CurrentBlip.Remove();
                        }
                    }
                }
                if (g17 != null)
                {
                    if (g17.IsDead)
                    {
                        if (g17.CurrentBlip.Exists())
                        {
                            g17.CurrentBlip.Remove();
                        }
                    }
                }
                if (g18 != null)
                {
                    if (g18.IsDead)
                    {
                        if (g18.CurrentBlip.Exists())
                        {
                            g18.CurrentBlip.Remove();
                        }
                    }
                }
                if (g19 != null)
                {
                    if (g19.IsDead)
                    {
                        if (g19.CurrentBlip.Exists())
                        {
                            g19.CurrentBlip.Remove();
                        }
                    }
                }
                if (g20 != null)
                {
                    if (g20.IsDead)
                    {
                        if (g20.CurrentBlip.Exists())
                        {
                            g20.CurrentBlip.Remove();
                        }
                    }
                }
                if (g21 != null)
                {
                    if (g21.IsDead)
                    {
                        if (g21.CurrentBlip.Exists())
                        {
                            g21.CurrentBlip.Remove();
                        }
                    }
                }
                // Player death is tested before the stage blocks, so a dead player never advances
                // the mission in the same pass.
                if (Game.Player.Character.IsDead)
                {
                    black = false;
                    black2 = false;
                    black3 = false;
                    Globals.progress = (0);
                    progress = (0);
                    if (Van != null)
                    {
                        if (Van.CurrentBlip.Exists())
                        {
                            Van.CurrentBlip.Remove();
                        }
                    }
                    // Same blip teardown as the wrecked-van path, guarded the same way for peds
                    // that were never created or whose blip is already gone.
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
                    // Unlike the wrecked-van path, this stops the mission music through the
                    // GLOBAL_KILL_MUSIC event and cancels RAMPAGE_5_START, the event that stage 0
                    // starts.
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    Wait(500);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "RAMPAGE_5_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    if (tblip != null)
                    {
                        if (tblip.Exists())
                        {
                            tblip.Remove();
                        }
                    }
                    Globals.progress = (0);
                    black2 = false;
                    black = false;
                    // This cleanup is centred on Van.Position rather than the Globals point, with
                    // the same 80 and 60 unit radii, so it needs Van to be set when the player
                    // dies.
                    Ped[] nearbyPeds = World.GetNearbyPeds(Van.Position, (80));
                    for (int j = 0; j < nearbyPeds.Length; j++)
                    {
                        nearbyPeds[j].Delete();
                    }
                    foreach (Vehicle vehicle in World.GetNearbyVehicles(Van.Position, (60)))
                    {
                        vehicle.Delete();
                    }
                    progress = (0);
                    // As in the wrecked-van path, breaking here keeps the stage 0 block from
                    // running with progress already at 0.
                    break;
                }
                // Stage checks are separate if statements, not else-if, so when a stage raises
                // progress the next stage's block runs in the same pass; stage 0 ends by setting
                // progress to 1, so stage 1 acts at once.
                if (progress == 0)
                {
                    // The waits space the shard, the music start and the phone message over about
                    // three seconds; neither TickWhile nor the failure checks run during them.
                    Wait(1000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                    BigMessageThread.MessageInstance.ShowSimpleShard("Heist", "Steal the Benson.");
                    Wait(1000);
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "RAMPAGE_5_START");
                    Wait(1000);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "RAMPAGE_5_START");
                    // The briefing is shown as a picture notification with the CHAR_TREVOR contact
                    // image, followed by the text-arrive tone.
                    SendPictureNotification("The Ballas have a huge shipment of weed. Steal it and bring it to Ron.", "CHAR_TREVOR", 0, 1, "Trevor", "");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                    // Next(1, 11) excludes its upper bound, so r is 1 to 10 and exactly one of the
                    // ten blocks below sets Globals.xpos, ypos, zpos and heading; for example r =
                    // 3 gives the point (1309, 4325, 38) with heading 325.
                    int r = new System.Random().Next(1, 11);
                    if (r == 1)
                    {
                        Globals.xpos = 82;
                        Globals.ypos = 3751;
                        Globals.zpos = 39;
                        Globals.heading = 173;
                    }
                    if (r == 2)
                    {
                        Globals.xpos = 1274;
                        Globals.ypos = -3228;
                        Globals.zpos = 5;
                        Globals.heading = 56;
                    }
                    if (r == 3)
                    {
                        Globals.xpos = 1309;
                        Globals.ypos = 4325;
                        Globals.zpos = 38;
                        Globals.heading = 325;
                    }
                    if (r == 4)
                    {
                        Globals.xpos = 211;
                        Globals.ypos = 7003;
                        Globals.zpos = 2;
                        Globals.heading = 139;
                    }
                    if (r == 5)
                    {
                        Globals.xpos = 1565;
                        Globals.ypos = -2163;
                        Globals.zpos = 77;
                        Globals.heading = 356;
                    }
                    if (r == 6)
                    {
                        Globals.xpos = 1233;
                        Globals.ypos = 3583;
                        Globals.zpos = 34;
                        Globals.heading = 351;
                    }
                    if (r == 7)
                    {
                        Globals.xpos = 2577;
                        Globals.ypos = 408;
                        Globals.zpos = 108;
                        Globals.heading = 210;
                    }
                    if (r == 8)
                    {
                        Globals.xpos = -1905;
                        Globals.ypos = 2044;
                        Globals.zpos = 140;
                        Globals.heading = 197;
                    }
                    if (r == 9)
                    {
                        Globals.xpos = 3327;
                        Globals.ypos = 5454;
                        Globals.zpos = 18;
                        Globals.heading = 154;
                    }
                    if (r == 10)
                    {
                        Globals.xpos = 2107;
                        Globals.ypos = 4790;
                        Globals.zpos = 41;
                        Globals.heading = 88;
                    }
                    // The hash of "HATES_PLAYER" is used as a relationship group and is given to
                    // g2 only; g1 is not put in any group here.
                    int RelationshipGroup = Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");
                    // The Benson model is requested and then polled every 50 ms; this loop has no
                    // timeout, so setup waits for as long as loading takes.
                    new Model(VehicleHash.Benson).Request();
                    while (!new Model(VehicleHash.Benson).IsLoaded)
                        Wait(50);
                    // Around(1500) gives a point that far from the player, and after a two-second
                    // wait PlaceOnNextStreet moves the van onto a road near it; g1 is then created
                    // at the van's position.
                    Van = World.CreateVehicle(VehicleHash.Benson, Game.Player.Character.Position.Around((1500)));
                    Van.PrimaryColor = VehicleColor.MatteBlack;
                    Wait(2000);
                    Van.PlaceOnNextStreet();
                    // g1 gets health 100 and armour 100 through SET_PED_ARMOUR before being seated
                    // as the driver.
                    g1 = World.CreatePed(PedHash.BallaOrig01GMY, Van.Position);
                    g1.Heading = (312.3239f);
                    g1.Health = (100);
                    g1.SetIntoVehicle(Van, VehicleSeat.Driver);
                    Function.Call(Hash.SET_PED_ARMOUR, g1, (100f));
                    // TASK_VEHICLE_DRIVE_WANDER makes g1 drive the van around at speed 20 with
                    // driving style 447, so the van keeps moving until the player takes it.
                    Function.Call(Hash.TASK_VEHICLE_DRIVE_WANDER, g1, Van, (20f), (447));
                    // The yellow blip with ShowRoute draws a GPS route to the moving van; stage 1
                    // removes it once the player is inside.
                    Van.AddBlip();
                    Van.CurrentBlip.Sprite = BlipSprite.Van;
                    Van.CurrentBlip.Color = BlipColor.Yellow;
                    Van.CurrentBlip.ShowRoute = true;
                    // g2 is created at the Globals point offset by (10, 5) and then moved into the
                    // passenger seat, so in this method the chosen point only sets where g2
                    // appears and where the wrecked-van cleanup is centred.
                    g2 = World.CreatePed(PedHash.BallaEast01GMY, new Vector3(Globals.xpos + (10), Globals.ypos + (5), Globals.zpos));
                    g2.Health = (250);
                    // g2 is the armed guard: health 250, an assault rifle with 9999 rounds, and
                    // the HATES_PLAYER group.
                    g2.Weapons.Give(WeaponHash.AssaultrifleMk2, (9999), true, true);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g2, RelationshipGroup);
                    g2.SetIntoVehicle(Van, VehicleSeat.Passenger);
                    // Setting progress to 1 here lets the stage 1 block run later in this same
                    // pass.
                    progress = (1);
                }
                // Stage 1 waits for the player to be in the van, redrawing the subtitle on every
                // pass while they are not.
                if (progress == 1)
                {
                    if (Game.Player.Character.CurrentVehicle != Van)
                    {
                        UI.ShowSubtitle("Steal the ~b~Benson.");
                    }
                    // Entering the van removes its blip and moves to stage 2, which then runs in
                    // this same pass.
                    if (Game.Player.Character.CurrentVehicle == Van)
                    {
                        if (Van != null)
                        {
                            if (Van.CurrentBlip.Exists())
                            {
                                Van.CurrentBlip.Remove();
                            }
                        }
                        progress = (2);
                    }
                }
                // Stage 2 holds the mission while the player has any wanted level; once it is zero
                // a warehouse blip with a route is made at (606, -404, 24), the same point stage 4
                // measures distance to.
                if (progress == 2)
                {
                    if (Game.Player.WantedLevel >= (1))
                    {
                        UI.ShowSubtitle("Lose the Cops.");
                    }
                    if (Game.Player.WantedLevel < (1))
                    {
                        // A new blip is made each time stage 2 is entered; stages 3 and 4 remove
                        // the old blip before sending progress back to 2, so only one warehouse
                        // blip is on the map.
                        tblip = World.CreateBlip(new Vector3(606, -404, 24));
                        tblip.Color = BlipColor.Yellow;
                        tblip.Name = "Warehouse";
                        tblip.ShowRoute = true;
                        progress = (3);
                    }
                }
                // Stage 3: a wanted level sends the mission back to stage 2, leaving the van shows
                // the van blip and hides the warehouse route, and being in the van moves on to
                // stage 4.
                if (progress == 3)
                {
                    if (Game.Player.WantedLevel >= (1))
                    {
                        if (tblip != null)
                        {
                            if (tblip.Exists())
                            {
                                tblip.Remove();
                            }
                        }
                        // The checks below still run in this pass after progress drops to 2, so
                        // the stage 2 block itself only acts on the next pass.
                        progress = (2);
                    }
                    if (Game.Player.Character.CurrentVehicle != Van)
                    {
                        UI.ShowSubtitle("Get back in the ~b~Benson.");
                        if (Van != null)
                        {
                            // The van blip is added only when missing, so repeated passes with the
                            // player on foot do not stack blips; it is blue here, unlike the
                            // yellow one at setup.
                            if (!Van.CurrentBlip.Exists())
                            {
                                Van.AddBlip();
                                Van.CurrentBlip.Sprite = BlipSprite.Van;
                                Van.CurrentBlip.Color = BlipColor.Blue;
                                Van.CurrentBlip.ShowRoute = true;
                            }
                        }
                        if (tblip != null)
                        {
                            if (tblip.Exists())
                            {
                                // Hiding the warehouse route while the van blip shows its own
                                // route leaves the GPS pointing at the van.
                                tblip.ShowRoute = false;
                            }
                        }
                    }
                    // Back in the van: the van blip goes, the warehouse route returns and stage 4
                    // takes over.
                    if (Game.Player.Character.CurrentVehicle == Van)
                    {
                        UI.ShowSubtitle("Deliver the ~b~Benson ~w~to the ~y~warehouse.");
                        if (Van != null)
                        {
                            if (Van.CurrentBlip.Exists())
                            {
                                Van.CurrentBlip.Remove();
                            }
                        }
                        tblip.ShowRoute = true;
                        progress = (4);
                    }
                }
                // Stage 4 repeats stage 3's wanted and van checks but does not advance on entering
                // the van; it advances only when the player comes within 10 units of the warehouse
                // point.
                if (progress == 4)
                {
                    if (Game.Player.WantedLevel >= (1))
                    {
                        if (tblip != null)
                        {
                            if (tblip.Exists())
                            {
                                tblip.Remove();
                            }
                        }
                        progress = (2);
                    }
                    // Same on-foot handling as stage 3: the van blip is re-added if missing and
                    // the warehouse route is hidden.
                    if (Game.Player.Character.CurrentVehicle != Van)
                    {
                        UI.ShowSubtitle("Get back in the ~b~Benson.");
                        if (Van != null)
                        {
                            if (!Van.CurrentBlip.Exists())
                            {
                                Van.AddBlip();
                                Van.CurrentBlip.Sprite = BlipSprite.Van;
                                Van.CurrentBlip.Color = BlipColor.Blue;
                                Van.CurrentBlip.ShowRoute = true;
                            }
                        }
                        if (tblip != null)
                        {
                            if (tblip.Exists())
                            {
                                tblip.ShowRoute = false;
                            }
                        }
                    }
                    // While in the van, stage 4 stays put and keeps the warehouse route shown
                    // until the distance check below passes.
                    if (Game.Player.Character.CurrentVehicle == Van)
                    {
                        UI.ShowSubtitle("Deliver the ~b~Benson ~w~to the ~y~warehouse.");
                        if (Van != null)
                        {
                            if (Van.CurrentBlip.Exists())
                            {
                                Van.CurrentBlip.Remove();
                            }
                        }
                        tblip.ShowRoute = true;
                    }
                    // Distance is taken from the player's position, not the van's; a player 8
                    // units from (606, -404, 24) sets go and moves to stage 5, while one 12 units
                    // away stays in stage 4.
                    bool go = Game.Player.Character.Position.DistanceTo(new Vector3(606, -404, 24)) < 10;
                    if (go == true)
                    {
                        progress = (5);
                    }
                }
                // Stage 5 is the pass path: flags and progress are reset first, then the cutscene
                // plays, the reward is paid and the area is cleared before the method returns.
                if (progress == 5)
                {
                    black = false;
                    black2 = false;
                    black3 = false;
                    Globals.progress = (0);
                    progress = (0);
                    // The music is stopped the same way as on player death.
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    Wait(500);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "RAMPAGE_5_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    if (tblip != null)
                    {
                        if (tblip.Exists())
                        {
                            tblip.Remove();
                        }
                    }
                    Wait(50);
                    // The screen fades out over one second, and the Wait(1000) after it lets the
                    // fade finish before vehicles are deleted, so the deletions happen off-screen.
                    Game.FadeScreenOut((1000));
                    Wait(1000);
                    // Vector3 is a value type, so the van's position is copied here; the next loop
                    // deletes every vehicle within 20 units, the van included, and the final
                    // cleanup still centres on this copy.
                    Vector3 deliveredVanPos = Van.Position;
                    foreach (Vehicle vehicle in World.GetNearbyVehicles(deliveredVanPos, (20)))
                    {
                        vehicle.Delete();
                    }
                    // The player's current model and Franklin01SMY are each requested with a 10000
                    // ms timeout and then polled every 50 ms; the polling loops themselves have no
                    // timeout.
                    Model playerModel = Game.Player.Character.Model;
                    playerModel.Request(10000);
                    Model male = PedHash.Franklin01SMY;
                    male.Request(10000);
                    while (!playerModel.IsLoaded)
                    {
                        Wait(50);
                    }
                    while (!male.IsLoaded)
                    {
                        Wait(50);
                    }
                    // saveOutfit is called on the player before any cutscene peds exist, and
                    // setOutit is applied to the player twice once the cutscene has started.
                    saveOutfit(Game.Player.Character);
                    // Three Franklin01SMY peds are made at the player's position with alpha 0, so
                    // they are invisible; they fill cutscene slots MP_2 to MP_4 and the player
                    // fills MP_1, each registered with the player's model.
                    cutscene1 = World.CreatePed(PedHash.Franklin01SMY, Game.Player.Character.Position);
                    cutscene2 = World.CreatePed(PedHash.Franklin01SMY, Game.Player.Character.Position);
                    cutscene3 = World.CreatePed(PedHash.Franklin01SMY, Game.Player.Character.Position);
                    Function.Call(Hash.SET_ENTITY_ALPHA, cutscene1, 0, false);
                    Function.Call(Hash.SET_ENTITY_ALPHA, cutscene2, 0, false);
                    Function.Call(Hash.SET_ENTITY_ALPHA, cutscene3, 0, false);
                    // The cutscene is requested and given 1.5 seconds before its four entities are
                    // registered; START_CUTSCENE is called only after all of them.
                    Function.Call(Hash.REQUEST_CUTSCENE, "mph_nar_wee_ext");
                    Wait(1500);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene1, "MP_2", 0, Game.Player.Character.Model, 64);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene2, "MP_3", 0, Game.Player.Character.Model, 64);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene3, "MP_4", 0, Game.Player.Character.Model, 64);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, Game.Player.Character, "MP_1", 0, Game.Player.Character.Model, 64);
                    Wait(250);
                    Function.Call(Hash.START_CUTSCENE, 8);
                    Wait(100);
                    setOutit(Game.Player.Character);
                    setOutit(Game.Player.Character);
                    // The screen fades back in once the cutscene has started, and the loop then
                    // polls IS_CUTSCENE_PLAYING every 50 ms, blocking until it ends.
                    Game.FadeScreenIn((1000));
                    while (Function.Call<bool>(Hash.IS_CUTSCENE_PLAYING, 8))
                    {
                        Wait(50);
                    }
                    // The helper peds are deleted only after the cutscene has finished with them.
                    cutscene1.Delete();
                    cutscene2.Delete();
                    cutscene3.Delete();
                    Wait(1000);
                    // The pass sound and the HEIST PASSED shard come one second after the
                    // cutscene, and three more seconds pass before the reward.
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                    BigMessageThread.MessageInstance.ShowColoredShard("HEIST PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW);
                    Wait((3000));
                    // Next(5000, 10000) excludes its upper bound, so the reward is 5000 to 9999; a
                    // roll of 7500 shows "$7500" in the notification and adds 7500 to
                    // Game.Player.Money.
                    System.Random moneyr = new System.Random();
                    int money = moneyr.Next(5000, 10000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                    UI.Notify("~w~Trevor deposited ~g~$" + money + " ~w~in to your account.");
                    Game.Player.Money = Game.Player.Money + money;
                    // The final cleanup deletes peds other than the player and vehicles within 80
                    // units of where the van stood on delivery.
                    Ped[] nearbyPeds = World.GetNearbyPeds(deliveredVanPos, (80));
                    for (int k = 0; k < nearbyPeds.Length; k++)
                    {
                        if (nearbyPeds[k] != Game.Player.Character) nearbyPeds[k].Delete();
                    }
                    foreach (Vehicle vehicle in World.GetNearbyVehicles(deliveredVanPos, (80)))
                    {
                        vehicle.Delete();
                    }
                    // Flags and progress are cleared once more after all the waits, and return
                    // leaves the method directly instead of going back to the while condition.
                    black = false;
                    black2 = false;
                    black3 = false;
                    Globals.progress = (0);
                    progress = (0);
                    return;
                }
            }
        }
    }
}
