/*
 * Runs one bike repossession job from briefing to payout on the script thread, pausing with Wait
 * between steps so the game keeps running. It picks a random spawn entry and a random bike and ped
 * pair, spawns the bike with a wandering driver and a route blip, then polls until the player sits
 * on the bike with no wanted level. A nested delivery loop then keeps a dealership blip and a
 * VALUE timer bar built from quote up to date, and holds the player in an inner loop while wanted.
 * If the bike becomes undriveable or the player dies, a teardown stops the music, removes blips,
 * deletes the bike and owner, and clears black and Globals.progress. Reaching the drop point plays
 * one of four cutscenes and adds quote to Player.Money.
 */
using System;
using System.Collections.Generic;
using GTA;
using GTA.Native;
using GTA.Math;
using System.Drawing;
using NativeUI;
using NAudio.Wave;

namespace Gestures
{
    public partial class Gestures : GTA.Script
    {
        /// <summary>
        /// Blocks the calling script until the job passes or fails, so it must run where Wait is
        /// allowed; it reads and writes the shared fields black, black2, cblip, quote, myPool,
        /// myTextBar, pedchoice, cargochoice, droplocation and the cutscene peds.
        /// </summary>
        public void BikeRepo()
        {
            // Each Wait yields to the game for the given milliseconds, so the sound, the shard and
            // the music cues play one after another instead of all in one frame.
            Wait(1000);
            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
            BigMessageThread.MessageInstance.ShowSimpleShard("Repo", "Repossess the bike for Simeon.", 5000); 
            Wait(1000);
            Function.Call(Hash.PREPARE_MUSIC_EVENT, "OJDG2_START"); //Getting farmer vibes
            Wait(1000);
            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "OJDG2_START");
            // Next(1, 16) excludes its upper bound, so Location falls in 1..15, and each value has
            // exactly one block below that writes all four Globals fields; for example Location 5
            // stores -1307.8, -919.89, 11.28 with heading 267.30.
            Random rnd = new Random();
            int Location = rnd.Next(1, 16);
            if (Location == 1)
            {
                Globals.xpos = 2064.47f;
                Globals.ypos = -8.3f;
                Globals.zpos = 212.69f;
                Globals.heading = 90.25f;
            }
            if (Location == 2)
            {
                Globals.xpos = 1957.37f;
                Globals.ypos = -1055.98f;
                Globals.zpos = 92.47f;
                Globals.heading = 154.75f;
            }
            if (Location == 3)
            {
                Globals.xpos = 195.06f;
                Globals.ypos = -2980.75f;
                Globals.zpos = 5.88f;
                Globals.heading = 154.22f;
            }
            if (Location == 4)
            {
                Globals.xpos = 1061.46f;
                Globals.ypos = -2049.17f;
                Globals.zpos = 13.04f;
                Globals.heading = 153.7f;
            }
            if (Location == 5)
            {
                Globals.xpos = -1307.8f;
                Globals.ypos = -919.89f;
                Globals.zpos = 11.28f;
                Globals.heading = 267.30f;
            }
            if (Location == 6)
            {
                Globals.xpos = -3079.86f;
                Globals.ypos = 226.88f;
                Globals.zpos = 14.13f;
                Globals.heading = 2.84f;
            }
            if (Location == 7)
            {
                Globals.xpos = -1495.74f;
                Globals.ypos = 2065.70f;
                Globals.zpos = 60.85f;
                Globals.heading = 18.27f;
            }
            if (Location == 8)
            {
                Globals.xpos = 1599.44f;
                Globals.ypos = 3670.9f;
                Globals.zpos = 34.51f;
                Globals.heading = 17.77f;
            }
            if (Location == 9)
            {
                Globals.xpos = 2245.82f;
                Globals.ypos = 5590.6f;
                Globals.zpos = 53.58f;
                Globals.heading = 169.32f;
            }
            if (Location == 10)
            {
                Globals.xpos = -552.96f;
                Globals.ypos = 5423.87f;
                Globals.zpos = 62.83f;
                Globals.heading = 24.34f;
            }
            if (Location == 11)
            {
                Globals.xpos = 393.53f;
                Globals.ypos = 6494.28f;
                Globals.zpos = 28.19f;
                Globals.heading = 97.73f;
            }
            if (Location == 12)
            {
                Globals.xpos = 3319.87f;
                Globals.ypos = 5435.47f;
                Globals.zpos = 16.74f;
                Globals.heading = 124.54f;
            }
            if (Location == 13)
            {
                Globals.xpos = 131.14f;
                Globals.ypos = 2278.89f;
                Globals.zpos = 95.51f;
                Globals.heading = 236.53f;
            }
            if (Location == 14)
            {
                Globals.xpos = -309.02f;
                Globals.ypos = 277.61f;
                Globals.zpos = 88.05f;
                Globals.heading = 243.48f;
            }
            if (Location == 15)
            {
                Globals.xpos = -548.53f;
                Globals.ypos = -1111.91f;
                Globals.zpos = 21.85f;
                Globals.heading = 203.67f;
            }
            Random rndcargo = new Random();
            int cargo = rndcargo.Next(1, 23);
            if (cargo == 1)
            {
                // The stored names keep their surrounding quote characters; the subtitle calls
                // later strip them with Replace before showing the bike name.
                pedchoice = "\"a_m_y_mexthug_01\"";
                cargochoice = "\"Akuma\"";
                // Every cargo branch does the same two things apart from its names: it sends the
                // Simeon picture message naming the bike and plays the text arrival tone.
                SendPictureNotification("I've sent you the location of the Akuma I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                
            }
            if (cargo == 2)
            {
                pedchoice = "\"g_m_y_mexgoon_03\"";
                cargochoice = "\"Bati\"";
                SendPictureNotification("I've sent you the location of the Bati I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 3)
            {
                pedchoice = "\"a_m_m_mexlabor_01\"";
                cargochoice = "\"BF400\"";
                SendPictureNotification("I've sent you the location of the BF400 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 4)
            {
                pedchoice = "\"g_m_y_mexgoon_02\"";
                cargochoice = "\"CarbonRS\"";
                SendPictureNotification("I've sent you the location of the CarbonRS I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 5)
            {
                pedchoice = "\"g_m_y_mexgoon_01\"";
                cargochoice = "\"Chimera\"";
                SendPictureNotification("I've sent you the location of the Chimera I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 6)
            {
                pedchoice = "\"g_m_y_mexgoon_03\"";
                cargochoice = "\"Cliffhanger\"";
                SendPictureNotification("I've sent you the location of the Cliffhanger I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 7)
            {
                pedchoice = "\"a_m_y_mexthug_01\"";
                cargochoice = "\"Defiler\"";
                SendPictureNotification("I've sent you the location of the Defiler I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 8)
            {
                pedchoice = "\"a_m_m_mexlabor_01\"";
                cargochoice = "\"Deathbike\"";
                SendPictureNotification("I've sent you the location of the Deathbike I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 9)
            {
                pedchoice = "\"a_m_m_mexlabor_01\"";
                cargochoice = "\"Double\"";
                SendPictureNotification("I've sent you the location of the Double I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 10)
            {
                pedchoice = "\"g_m_y_mexgoon_03\"";
                cargochoice = "\"Enduro\"";
                SendPictureNotification("I've sent you the location of the Enduro I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 11)
            {
                pedchoice = "\"g_m_y_mexgoon_03\"";
                cargochoice = "\"Faggio\"";
                SendPictureNotification("I've sent you the location of the Faggio I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 12)
            {
                pedchoice = "\"g_m_y_mexgoon_02\"";
                cargochoice = "\"Faggio2\"";
                SendPictureNotification("I've sent you the location of the Faggio2 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 13)
            {
                pedchoice = "\"g_m_y_mexgoon_02\"";
                cargochoice = "\"FCR2\"";
                SendPictureNotification("I've sent you the location of the FCR2 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 14)
            {
                pedchoice = "\"g_m_y_mexgoon_02\"";
                cargochoice = "\"Manchez\"";
                SendPictureNotification("I've sent you the location of the Manchez I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 15)
            {
                pedchoice = "\"g_m_y_mexgoon_01\"";
                cargochoice = "\"Nemesis\"";
                SendPictureNotification("I've sent you the location of the Nemesis I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 16)
            {
                pedchoice = "\"g_m_y_mexgoon_01\"";
                cargochoice = "\"Sanchez2\"";
                SendPictureNotification("I've sent you the location of the Sanchez2 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 17)
            {
                pedchoice = "\"g_m_y_mexgoon_01\"";
                cargochoice = "\"Vader\"";
                SendPictureNotification("I've sent you the location of the Vader I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 18)
            {
                pedchoice = "\"a_m_m_mexlabor_01\"";
                cargochoice = "\"Vortex\"";
                SendPictureNotification("I've sent you the location of the Vortex I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 19)
            {
                pedchoice = "\"a_m_m_mexlabor_01\"";
                cargochoice = "\"Thrust\"";
                SendPictureNotification("I've sent you the location of the Thrust I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 20)
            {
                pedchoice = "\"a_m_m_mexlabor_01\"";
                cargochoice = "\"Zombiea\"";
                SendPictureNotification("I've sent you the location of the Zombiea I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 21)
            {
                pedchoice = "\"g_m_y_mexgoon_03\"";
                cargochoice = "\"Lectro\"";
                SendPictureNotification("I've sent you the location of the Lectro I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            if (cargo == 22)
            {
                pedchoice = "\"g_m_y_mexgoon_03\"";
                cargochoice = "\"PCJ\"";
                SendPictureNotification("I've sent you the location of the PCJ I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

            }
            // The bike model comes from cargochoice, so the cargo roll above decides which vehicle
            // is spawned.
            Model cargochoicemodel = new Model(cargochoice);
            cargochoicemodel.Request(10);
            Vehicle tobestolen = World.CreateVehicle(cargochoicemodel, Game.Player.Character.Position.Around(1000f));
            // Polls every 100 ms until the game reports the vehicle exists, so no blip or driver
            // is attached to an entity that has not appeared yet.
            while (!tobestolen.Exists())
            {
                Wait(100);
            }
            tobestolen.PlaceOnNextStreet();
            // This yellow blip with its route marks the bike during the steal phase; the failure
            // and delivery paths remove it.
            Blip cargoBlip = tobestolen.AddBlip();
            cargoBlip.Sprite = (BlipSprite)522;
            cargoBlip.Color = BlipColor.Yellow;
            cargoBlip.ShowRoute = true;
            cargoBlip.Scale = .8f;
            // The owner is created at the bike's position with the ped model chosen together with
            // the bike, and the loop below waits in 500 ms steps until the ped exists before it is
            // set up.
            Ped owner = World.CreatePed(pedchoice, tobestolen.Position);
            while (!owner.Exists())
            {
                Wait(500);
            }
            owner.Heading = 312.3239f;
            owner.Health = 150;
            // The owner is put in the driver seat before the drive task is given, because the
            // wander task needs both the ped and its vehicle.
            owner.SetIntoVehicle(tobestolen, VehicleSeat.Driver);
            Function.Call(Hash.SET_DRIVER_ABILITY, owner, 100.0f);
            // Makes the owner drive around at speed 50 with the given driving style flags, so the
            // player has to catch a moving bike.
            Function.Call(Hash.TASK_VEHICLE_DRIVE_WANDER, owner, tobestolen, 50.0f, 447);
            // black keeps the steal phase running; every exit path below, whether failure or
            // success, sets it back to false.
            black = true;
            Wait(1000);
            // Steal phase: each pass runs TickWhile, yields 5 ms, updates the prompt, then checks
            // the failure conditions and the hand-off to delivery in that order.
            while (black)
            {
                TickWhile();
                Wait(5);
                if (!Game.Player.Character.IsInVehicle(tobestolen))
                {
                    if (Game.Player.WantedLevel < 1)
                    {
                        UI.ShowSubtitle("Steal the ~b~" + cargochoice.Replace("\"", String.Empty) + ".", 5000);
                    }
                }
                // An undriveable bike ends the job at once, whether or not the player has reached
                // it yet.
                if (!Function.Call<Boolean>(Hash.IS_VEHICLE_DRIVEABLE, tobestolen))
                {
                    // The stop cue is prepared, triggered after 500 ms, and then both the start
                    // and stop events are cancelled so no job music keeps playing after the job
                    // ends.
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "OJDG_STOP");
                    Wait(500);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "OJDG_STOP");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG2_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG_STOP"); //Stops it
                    // Each cleanup step first checks Exists, so the teardown works even when the
                    // entity is already gone and cannot be removed or deleted twice.
                    if (cargoBlip.Exists())
                    {
                        cargoBlip.Remove();
                    }
                    if (tobestolen.Exists())
                    {
                        tobestolen.Delete();
                    }
                    if (owner.Exists())
                    {
                        owner.Delete();
                    }
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "ScreenFlash", "MissionFailedSounds", 1);
                    BigMessageThread.MessageInstance.ShowColoredShard("JOB FAILED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_RED, 5000);
                    // Clearing black here and then breaking ends the steal loop and returns from
                    // the method with Globals.progress reset to 0.
                    black = false;
                    Globals.progress = 0;
                    Wait(2000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                    UI.Notify("~b~Job: ~w~Job failed. The bike was destroyed.", false);
                    break;
                }
                // Player death uses the same teardown as the destroyed-bike branch, but shows no
                // JOB FAILED shard.
                if (Game.Player.Character.IsDead)
                {
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "OJDG_STOP");
                    Wait(500);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "OJDG_STOP");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG2_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG_STOP"); //Stops it
                    if (cargoBlip.Exists())
                    {
                        cargoBlip.Remove();
                    }
                    if (tobestolen.Exists())
                    {
                        tobestolen.Delete();
                    }
                    if (owner.Exists())
                    {
                        owner.Delete();
                    }
                    black = false;
                    Globals.progress = 0;
                    Wait(2000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                    UI.Notify("~b~Job: ~w~Job failed. The bike was destroyed.", false);
                    break;
                }
                if(Game.Player.WantedLevel >= 1)
                {
                    UI.ShowSubtitle("Lose the Cops.", 5000);
                }
                // The delivery phase starts only once the player is on the bike and not wanted; if
                // the player is wanted, the loop keeps asking them to lose the police.
                if(Game.Player.Character.IsInVehicle(tobestolen) && Game.Player.WantedLevel < 1)
                {
                    SendPictureNotification("Great, now deliver it to my dealership and try not to ruin it.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                    // The dealership blip marks the drop point at (-27, -1083, 26), the same point
                    // used later for the marker and the 3-unit drop check.
                    cblip = World.CreateBlip(new Vector3(-27f, -1083f, 26f));
                    cblip.Color = BlipColor.Yellow;
                    cblip.Name = "Simeon's Dealership";
                    cblip.ShowRoute = true;
                    // black2 keeps the delivery loop running; only the drop branch clears it, and
                    // the failure branches leave the loop with break.
                    black2 = true;
                    // GetQuote runs before quote is read, and the old myTextBar is removed before
                    // the new one is added, so the pool holds just one VALUE bar with the current
                    // figure.
                    GetQuote();
                    myPool.Remove(myTextBar);
                    myTextBar = new TextTimerBar("VALUE:", "~g~$" + quote.ToString());
                    myPool.Add(myTextBar);
                    // Delivery loop: it restores the blip, redraws the value bar, runs the inner
                    // wanted loop, checks for failure, then tests the drop point; each pass ends
                    // with a 5 ms Wait.
                    while (black2)
                    {
                        // The wanted loop below removes cblip on every pass, so this check brings
                        // the blip and its route back once the player is no longer wanted.
                        if (!cblip.Exists())
                        {
                            cblip = World.CreateBlip(new Vector3(-27f, -1083f, 26f));
                            cblip.Color = BlipColor.Yellow;
                            cblip.Name = "Simeon's Dealership";
                            cblip.ShowRoute = true;
                        }
                        // The timer bar pool is drawn only when the player is more than 20 units
                        // from (-211, -1324, 30); within that radius the bar and the delivery
                        // subtitle are not shown.
                        if(Game.Player.Character.Position.DistanceTo(new Vector3(-211f, -1324f, 30f)) > 20)
                        {
                            myPool.Draw();
                        }
                        // The VALUE bar is rebuilt on every pass, so the amount shown follows
                        // whatever quote holds after each GetQuote call.
                        GetQuote();
                        myPool.Remove(myTextBar);
                        myTextBar = new TextTimerBar("VALUE:", "~g~$" + quote.ToString());
                        myPool.Add(myTextBar);
                        TickWhile();
                        // While the player is wanted, delivery stalls here: the value bar keeps
                        // updating, the dealership blip is removed, and the police prompt repeats
                        // every 5 ms until the wanted level drops to 0.
                        while (Game.Player.WantedLevel > 0)
                        {
                            // A break in this inner loop leaves only the wanted loop; the death
                            // and bike checks after it run next.
                            if (Game.Player.Character.IsDead)
                            {
                                Function.Call(Hash.PREPARE_MUSIC_EVENT, "OJDG_STOP");
                                Wait(500);
                                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "OJDG_STOP");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG2_START");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG_STOP"); //Stops it
                                if (cblip.Exists())
                                {
                                    cblip.Remove();
                                }
                                if (cargoBlip.Exists())
                                {
                                    cargoBlip.Remove();
                                }
                                if (tobestolen.Exists())
                                {
                                    tobestolen.Delete();
                                }
                                if (owner.Exists())
                                {
                                    owner.Delete();
                                }
                                black = false;
                                Globals.progress = 0;
                                Wait(2000);
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                UI.Notify("~b~Job: ~w~Job failed. You died.", false);
                                break;
                            }
                            // This check repeats the delivery-phase teardown, so the bike can
                            // still fail the job while the player is evading the police.
                            if (!Function.Call<Boolean>(Hash.IS_VEHICLE_DRIVEABLE, tobestolen))
                            {
                                Function.Call(Hash.PREPARE_MUSIC_EVENT, "OJDG_STOP");
                                Wait(500);
                                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "OJDG_STOP");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG2_START");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG_STOP"); //Stops it
                                if (cblip.Exists())
                                {
                                    cblip.Remove();
                                }
                                if (cargoBlip.Exists())
                                {
                                    cargoBlip.Remove();
                                }
                                if (tobestolen.Exists())
                                {
                                    tobestolen.Delete();
                                }
                                if (owner.Exists())
                                {
                                    owner.Delete();
                                }
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "ScreenFlash", "MissionFailedSounds", 1);
                                BigMessageThread.MessageInstance.ShowColoredShard("JOB FAILED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_RED, 5000);
                                black = false;
                                Globals.progress = 0;
                                Wait(2000);
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                UI.Notify("~b~Job: ~w~Job failed. The bike was destroyed.", false);
                                break;
                            }
                            // Same 20-unit rule as in the outer delivery loop, so the bar stays
                            // hidden near (-211, -1324, 30) even while the player is wanted.
                            if (Game.Player.Character.Position.DistanceTo(new Vector3(-211f, -1324f, 30f)) > 20)
                            {
                                myPool.Draw();
                            }
                            GetQuote();
                            myPool.Remove(myTextBar);
                            myTextBar = new TextTimerBar("VALUE:", "~g~$" + quote.ToString());
                            myPool.Add(myTextBar);
                            TickWhile();
                            if (cblip.Exists())
                            {
                                cblip.Remove();
                            }
                            Wait(5);
                            UI.ShowSubtitle("Lose the Cops.", 5000);
                        }
                        // These checks run after the wanted loop ends, so they catch a death or a
                        // destroyed bike that happened outside the wanted loop.
                        if (Game.Player.Character.IsDead)
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "OJDG_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "OJDG_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG2_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG_STOP"); //Stops it
                            if (cblip.Exists())
                            {
                                cblip.Remove();
                            }
                            if (cargoBlip.Exists())
                            {
                                cargoBlip.Remove();
                            }
                            if (tobestolen.Exists())
                            {
                                tobestolen.Delete();
                            }
                            if (owner.Exists())
                            {
                                owner.Delete();
                            }
                            black = false;
                            Globals.progress = 0;
                            Wait(2000);
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            UI.Notify("~b~Job: ~w~Job failed. You died.", false);
                            // break leaves only the delivery loop; black is already false, so the
                            // steal loop ends after this pass and the method returns.
                            break;
                        }
                        if (!Function.Call<Boolean>(Hash.IS_VEHICLE_DRIVEABLE, tobestolen))
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "OJDG_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "OJDG_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG2_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG_STOP"); //Stops it
                            if (cblip.Exists())
                            {
                                cblip.Remove();
                            }
                            if (cargoBlip.Exists())
                            {
                                cargoBlip.Remove();
                            }
                            if (tobestolen.Exists())
                            {
                                tobestolen.Delete();
                            }
                            if (owner.Exists())
                            {
                                owner.Delete();
                            }
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "ScreenFlash", "MissionFailedSounds", 1);
                            BigMessageThread.MessageInstance.ShowColoredShard("JOB FAILED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_RED, 5000);
                            black = false;
                            Globals.progress = 0;
                            Wait(2000);
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            UI.Notify("~b~Job: ~w~Job failed. The bike was destroyed.", false);
                            break;
                        }
                        Wait(5);
                        // droplocation becomes true once the player is within 3 units of the
                        // dealership point; for example, a distance of 2.4 triggers the hand-in
                        // and a distance of 3.0 does not.
                        droplocation = Game.Player.Character.Position.DistanceTo(new Vector3(-27f, -1083f, 26f)) < 3;
                        // The delivery subtitle uses the same 20-unit exclusion around (-211,
                        // -1324, 30) as the value bar.
                        if (Game.Player.Character.Position.DistanceTo(new Vector3(-211f, -1324f, 30f)) > 20)
                        {
                            UI.ShowSubtitle("Deliver the ~b~" + cargochoice.Replace("\"", String.Empty) + " ~w~to ~y~Simeon's Dealership.", 5000);
                        }
                        // The yellow cylinder is drawn only within 20 units of the dealership, so
                        // it appears as the player approaches the 3-unit drop radius.
                        if (Game.Player.Character.Position.DistanceTo(new Vector3(-27f, -1083f, 26f)) < 20)
                        {
                            Vector3 groundPos = Game.Player.Character.Position;
                            // Subtracts the player's height above ground from their Z to get the
                            // ground level under them; for example, Z 30.5 with 0.9 above ground
                            // gives 29.6, and the marker at the dealership XY uses that height.
                            groundPos.Z = Game.Player.Character.Position.Z - Game.Player.Character.HeightAboveGround;
                            World.DrawMarker(MarkerType.VerticalCylinder, new Vector3(-27f, -1083f, groundPos.Z), new Vector3(0f, 0f, 0f), new Vector3(0f, 0f, 0f), new Vector3(.5f, .5f, .5f), Color.Yellow, false, true, 2, false, "", "", false);
                        }
                        // Success path: it stops the music, takes a final quote, clears both loop
                        // flags and the progress value, then runs the cutscene and the payout
                        // before both loops end.
                        if (droplocation)
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "OJDG_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "OJDG_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG2_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "OJDG_STOP"); //Stops it
                            // This is the last GetQuote call, so the quote it leaves is the amount
                            // shown in the deposit message and added to the player's money.
                            GetQuote();
                            Globals.progress = 0;
                            // Both flags are cleared here, but the rest of this branch still runs
                            // to the end before the delivery and steal loops check them again.
                            black = false;
                            black2 = false;
                            // CurrentVehicle is null when the player is on foot.
                            if (Game.Player.Character.CurrentVehicle != null)
                            {
                                Game.Player.Character.CurrentVehicle.Speed = 0f;
                            }
                            Wait(50);
                            // The screen fades out over one second, so the bike, owner and blips
                            // are deleted while the player cannot see them.
                            Game.FadeScreenOut(1000);
                            Wait(1000);
                            if (cargoBlip.Exists())
                            {
                                cargoBlip.Remove();
                            }
                            if (tobestolen.Exists())
                            {
                                tobestolen.Delete();
                            }
                            if (owner.Exists())
                            {
                                owner.Delete();
                            }
                            if (cblip.Exists())
                            {
                                cblip.Remove();
                            }
                            Wait(1000);
                            // The player's current model and the cutscene ped model are requested
                            // and then polled every 50 ms until both are loaded, because the peds
                            // below are created from the cutscene model.
                            Model oldmodel = Game.Player.Character.Model;
                            oldmodel.Request(10000);
                            Model cutscenemodel = new Model(-1404353274);
                            cutscenemodel.Request(10000);
                            while (!oldmodel.IsLoaded)
                            {
                                Wait(50);
                            }
                            while (!cutscenemodel.IsLoaded)
                            {
                                Wait(50);
                            }
                            saveOutfit(Game.Player.Character);
                            // Three extra peds are spawned at the player's position and made fully
                            // transparent with alpha 0, so they can fill the MP_2 to MP_4 cutscene
                            // slots without being seen.
                            cutscene1 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
                            cutscene2 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
                            cutscene3 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
                            Function.Call(Hash.SET_ENTITY_ALPHA, cutscene1, 0, false);
                            Function.Call(Hash.SET_ENTITY_ALPHA, cutscene2, 0, false);
                            Function.Call(Hash.SET_ENTITY_ALPHA, cutscene3, 0, false);
                            // Next(1, 5) gives 1..4, and each value requests exactly one of the
                            // four cutscene names below.
                            Random cutsceneconclusion = new Random();
                            int cutscenenum = cutsceneconclusion.Next(1, 5);
                            if (cutscenenum == 1)
                            {
                                Function.Call(Hash.REQUEST_CUTSCENE, "mp_intro_mcs_12_a3");
                            }
                            if (cutscenenum == 2)
                            {
                                Function.Call(Hash.REQUEST_CUTSCENE, "mp_intro_mcs_12_a1");
                            }
                            if (cutscenenum == 3)
                            {
                                Function.Call(Hash.REQUEST_CUTSCENE, "mp_int_mcs_12_a3_4");
                            }
                            if (cutscenenum == 4)
                            {
                                Function.Call(Hash.REQUEST_CUTSCENE, "mp_int_mcs_12_a3_3");
                            }
                            // The 1.5-second wait gives the requested cutscene time before
                            // entities are registered for it.
                            Wait(1500);
                            // The helper peds are bound to handles MP_2, MP_3 and MP_4, and the
                            // player to MP_1, all using the player's model, before the cutscene is
                            // started.
                            Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene1, "MP_2", 0, Game.Player.Character.Model, 64);
                            Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene2, "MP_3", 0, Game.Player.Character.Model, 64);
                            Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene3, "MP_4", 0, Game.Player.Character.Model, 64);
                            Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, Game.Player.Character, "MP_1", 0, Game.Player.Character.Model, 64);
                            Wait(250);
                            // Starting the cutscene only after all four registrations, with a
                            // short wait before, means each handle already has its entity when
                            // playback begins.
                            Function.Call(Hash.START_CUTSCENE, 8);
                            Wait(100);
                            setOutit(Game.Player.Character);
                            setOutit(Game.Player.Character);
                            // The screen fades back in once the cutscene has started, so the
                            // player does not see the switch from the dealership scene.
                            Game.FadeScreenIn(1000);
                            // Polls every 50 ms until the cutscene stops playing, so the helper
                            // peds are deleted only after the scene has finished.
                            while (Function.Call<Boolean>(Hash.IS_CUTSCENE_PLAYING, 8))
                            {
                                Wait(50);
                            }
                            cutscene1.Delete();
                            cutscene2.Delete();
                            cutscene3.Delete();
                            Wait(1000);
                            // The pass sound and JOB PASSED shard come one second after the
                            // cutscene ends, and the deposit notice follows three seconds later.
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                            BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                            Wait(3000);
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            UI.Notify("~w~Simeon deposited ~g~$" + quote.ToString() + " ~w~in to your account.", false);
                            // Adds the final quote to the player's money after the notice shows
                            // the same amount; after this, the cleared flags end both loops and
                            // the method returns.
                            Game.Player.Money = Game.Player.Money + quote;                            
                        }
                    }
                }
            }
        }
    }
}
