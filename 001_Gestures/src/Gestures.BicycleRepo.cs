/*
 * Runs a randomized bicycle repossession job from announcement to payout as one long call that
 * only yields to the game through Script.Wait. It picks one of seven rider and bike pairings,
 * spawns the bike 900 units from the player with a wandering rider on it, and marks it with a
 * route blip. An outer loop waits until the player is on the bike with no wanted level. A nested
 * delivery loop then guides the player to a fixed drop point and keeps a value bar from GetQuote
 * up to date, with a further loop that runs while the player is wanted. A wrecked bike or a dead
 * player fails the job, reaching the drop point pays quote into the player's money, and every exit
 * path clears black, resets Globals.progress to 0 and deletes the spawned bike and rider, working
 * through shared fields such as black, black2, cblip, quote, myPool and myTextBar.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GTA;
using GTA.Math;
using GTA.Native;
using System.Drawing;
using NativeUI;



namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Does not return until the job ends in failure or success, so a caller is blocked for the
        /// whole job; each loop below advances only through its Script.Wait calls.
        /// </summary>
        public void BicycleRepo()
        {

			    // The one-second waits space out the alert sound, the job shard and the music cue,
			    // and the music event is prepared a second before it is triggered.
			    Script.Wait(1000);
				Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
				NativeUI.BigMessageThread.MessageInstance.ShowSimpleShard("Repo", "Repossess the bicycle for Mr Spoke.", 5000);
                Script.Wait(1000);
                Function.Call(Hash.PREPARE_MUSIC_EVENT, "EXTREME1_START");
                Script.Wait(1000);
                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "EXTREME1_START");

 
                // Next(1, 12) excludes its upper bound, so randomIndex is 1 through 11 and exactly
                // one of the eleven blocks below runs; for example 4 stores (1040.35, -550.25,
                // 60.16) with heading 46.97.
                Random coords = new Random();
                int randomIndex = coords.Next(1, 12);

                if (randomIndex == 1)
                {
                    // Each block writes a position and heading into the shared Globals fields
                    // rather than into locals.
                    Globals.xpos = -1543.53f;
                    Globals.ypos = -1052.07f;
                    Globals.zpos = 5.93f;
                    Globals.heading = 229.15f;
                }

                if (randomIndex == 2)
                {
                    Globals.xpos = -3235.84f;
                    Globals.ypos = 1243.76f;
                    Globals.zpos = 3.06f;
                    Globals.heading = 166.9f;
                }

                if (randomIndex == 3)
                {
                    Globals.xpos = 2719.29f;
                    Globals.ypos = -725.96f;
                    Globals.zpos = 18.6f;
                    Globals.heading = 156.03f;
                }

                if (randomIndex == 4)
                {
                    Globals.xpos = 1040.35f;
                    Globals.ypos = -550.25f;
                    Globals.zpos = 60.16f;
                    Globals.heading = 46.97f;
                }

                if (randomIndex == 5)
                {
                    Globals.xpos = -88.99f;
                    Globals.ypos = 1208.37f;
                    Globals.zpos = 277.59f;
                    Globals.heading = 266.28f;
                }

                if (randomIndex == 6)
                {
                    Globals.xpos = -964.24f;
                    Globals.ypos = -1189.16f;
                    Globals.zpos = 4.21f;
                    Globals.heading = 21.76f;
                }

                if (randomIndex == 7)
                {
                    Globals.xpos = 306.07f;
                    Globals.ypos = -1688.86f;
                    Globals.zpos = 29.29f;
                    Globals.heading = 50.52f;
                }

                if (randomIndex == 8)
                {
                    Globals.xpos = -762.14f;
                    Globals.ypos = 2320.35f;
                    Globals.zpos = 73.25f;
                    Globals.heading = 142.46f;
                }

                if (randomIndex == 9)
                {
                    Globals.xpos = 2341.66f;
                    Globals.ypos = 1475.2f;
                    Globals.zpos = 55.7f;
                    Globals.heading = 359.12f;
                }

                if (randomIndex == 10)
                {
                    Globals.xpos = 2150.14f;
                    Globals.ypos = 55.55f;
                    Globals.zpos = 222.75f;
                    Globals.heading = 272.98f;
                }

                if (randomIndex == 11)
                {
                    Globals.xpos = -746.2f;
                    Globals.ypos = 810.89f;
                    Globals.zpos = 213.36f;
                    Globals.heading = 235.06f;
                }





                // Next(1, 8) gives 1 through 7, so exactly one rider model and bike pairing is
                // chosen; for example 5 pairs a beach rider model with "Tribike".
                Random type = new Random();
                int randomIndex1 = type.Next(1, 8);

                if (randomIndex1 == 1)
                {
                    // Both names are stored wrapped in literal double quotes; the subtitle code
                    // further down strips them with Replace before showing the bike name to the
                    // player.
                    pedchoice = "\"a_m_m_skater_01\"";
                    cargochoice = "\"BMX\"";
                    // Every case pairs the mechanic portrait notification with the phone text
                    // tone; cases 5 to 7 all say Tribike in the message while choosing different
                    // bike models.
                    SendPictureNotification("Some little shit stole a BMX from us. Bring it back.", "CHAR_MECHANIC", 0, 1, "Mr Spoke", "");
					Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                }

                if (randomIndex1 == 2)
                {
                    pedchoice = "\"a_m_y_skater_01\"";
                    cargochoice = "\"Cruiser\"";
                    SendPictureNotification("Some little shit stole a Cruiser from us. Bring it back.", "CHAR_MECHANIC", 0, 1, "Mr Spoke", "");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                }

                if (randomIndex1 == 3)
                {
                    pedchoice = "\"a_m_y_skater_02\"";
                    cargochoice = "\"Fixter\"";
                    SendPictureNotification("Some little shit stole a Fixter from us. Bring it back.", "CHAR_MECHANIC", 0, 1, "Mr Spoke", "");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                }

                if (randomIndex1 == 4)
                {
                    pedchoice = "\"a_f_y_skater_01\"";
                    cargochoice = "\"Scorcher\"";
                    SendPictureNotification("Some little shit stole a Scorcher from us. Bring it back.", "CHAR_MECHANIC", 0, 1, "Mr Spoke", "");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                }

                if (randomIndex1 == 5)
                {
                    pedchoice = "\"a_m_y_beach_02\"";
                    cargochoice = "\"Tribike\"";
                    SendPictureNotification("Some little shit stole a Tribike from us. Bring it back.", "CHAR_MECHANIC", 0, 1, "Mr Spoke", "");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                }

                if (randomIndex1 == 6)
                {
                    pedchoice = "\"a_m_y_beach_01\"";
                    cargochoice = "\"Tribike2\"";
                    SendPictureNotification("Some little shit stole a Tribike from us. Bring it back.", "CHAR_MECHANIC", 0, 1, "Mr Spoke", "");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                }

                if (randomIndex1 == 7)
                {
                    pedchoice = "\"a_m_y_beach_03\"";
                    cargochoice = "\"Tribike3\"";
                    SendPictureNotification("Some little shit stole a Tribike from us. Bring it back.", "CHAR_MECHANIC", 0, 1, "Mr Spoke", "");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                }

                // The model is built from cargochoice exactly as stored, and Request(10) asks the
                // game to load it before the vehicle is created from it.
                Model mainmodel = new Model(cargochoice);

                mainmodel.Request(10);



                // Spawns the bike 900 units from the player's current position in a random
                // direction, so the player has to travel to reach it.
                var car = World.CreateVehicle(mainmodel, Game.Player.Character.Position.Around(900));

                // Polls every 100 ms with no timeout; the code only moves on once the vehicle
                // handle exists.
                while (!car.Exists())
                {
                    Script.Wait(100);
                }
				
				// Moves the bike onto the nearest street so the rider starts on a road.
				car.PlaceOnNextStreet();

                // The blip is attached to the bike, so its marker and route line follow the bike
                // as the rider moves.
                Blip bikeBlip = car.AddBlip();
                bikeBlip.Sprite = (BlipSprite)348;
                bikeBlip.Color = BlipColor.Blue;
                bikeBlip.ShowRoute = true;
                bikeBlip.Scale = 0.8f;

                // The rider is created at the bike's position and must exist before it is seated
                // in the driver seat below, which is why this second wait loop comes first.
                Ped bikethief = World.CreatePed(pedchoice, car.Position);

                while (!bikethief.Exists())
                {
                    Script.Wait(500);
                }
				
				bikethief.Heading = 312.3239f;
				
				bikethief.Health = 150;
				
                bikethief.SetIntoVehicle(car, VehicleSeat.Driver);

                // Maximum driver ability plus a wander task at speed 50 with driving style 447
                // keeps the rider roaming rather than parked or heading to a set destination.
                Function.Call(Hash.SET_DRIVER_ABILITY, bikethief, 100f);

                Function.Call(Hash.TASK_VEHICLE_DRIVE_WANDER, bikethief, car, 50f, 447);
                #region Mission 
                // black keeps the outer job loop running; every failure path and the success path
                // set it back to false.
                black = true;



                Script.Wait(1000);

                // Each pass checks for a wrecked bike first, then a dead player, and only after
                // that the wanted level and whether the player is on the bike.
                while (black)
                {
                    // TickWhile runs on every pass of the job loops, including the delivery and
                    // wanted-level loops further down.
                    TickWhile();

                    Script.Wait(5);


                    // The steal prompt shows only while the player is off the bike and not wanted;
                    // while wanted the "Lose the Cops." prompt below takes over.
                    if (!(Game.Player.Character.IsInVehicle(car)) && Game.Player.WantedLevel < 1)
                    {

                        UI.ShowSubtitle("Steal the ~b~" + cargochoice.Replace("\"", string.Empty) + ".", 5000);

                    }





                    // This check comes before the death check, so when the bike is wrecked and the
                    // player is dead on the same pass, the job reports a destroyed bike.
                    if (!(Function.Call<bool>(Hash.IS_VEHICLE_DRIVEABLE, car)))
                    {
                        // The stop cue is prepared, triggered half a second later, and then both
                        // the start and stop events are cancelled; every exit path repeats this
                        // same sequence.
                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "EXTREME1_STOP");
                        Script.Wait(500);
                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "EXTREME1_STOP");
                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_START");
                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_STOP");

                        // Each blip and entity is checked with Exists before removal, so cleanup
                        // skips anything the game has already removed.
                        if (bikeBlip.Exists())
                        {
                            bikeBlip.Remove();
                        }

                        if (car.Exists())
                        {
                            car.Delete();
                        }


                        if (bikethief.Exists())
                        {
                            bikethief.Delete();
                        }

                       
                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "ScreenFlash", "MissionFailedSounds", 1);
                        NativeUI.BigMessageThread.MessageInstance.ShowColoredShard("JOB FAILED", "", NativeUI.HudColor.HUD_COLOUR_BLACK, NativeUI.HudColor.HUD_COLOUR_RED, 5000);

                        // black is cleared and then break leaves the outer loop immediately
                        // instead of waiting for the loop condition.
                        black = false;




                        // Globals.progress is reset to 0 on every exit path, the successful
                        // delivery included.
                        Globals.progress = 0;
                        Script.Wait(2000);
                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                        UI.Notify("~b~Job: ~w~Job failed. The bike was destroyed.");


                        break;
                    }



                    else
                    {


                        // A dead player gets the same cleanup as a wrecked bike but without the
                        // JOB FAILED shard; the notification text is the same one used for a
                        // wrecked bike.
                        if (Game.Player.Character.IsDead)
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "EXTREME1_STOP");
                            Script.Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "EXTREME1_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_STOP");

                            if (bikeBlip.Exists())
                            {
                                bikeBlip.Remove();
                            }

                            if (car.Exists())
                            {
                                car.Delete();
                            }


                            if (bikethief.Exists())
                            {
                                bikethief.Delete();
                            }

                            black = false;

                            Globals.progress = 0;
                            Script.Wait(2000);
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            UI.Notify("~b~Job: ~w~Job failed. The bike was destroyed.");

                            break;


                        }


                        else
                        {

                            // Any wanted level shows the prompt again on each pass, and the
                            // delivery stage below cannot start until the wanted level is zero.
                            if (!(Game.Player.WantedLevel < 1))
                            {
                                UI.ShowSubtitle("Lose the Cops.", 5000);
                            }

                            // The delivery stage starts only when the player is on the bike with
                            // no wanted level, and it runs inside this pass, so the outer loop
                            // does not continue until the delivery loop ends.
                            if ((Game.Player.Character.IsInVehicle(car))  && Game.Player.WantedLevel < 1)
                            {
                                SendPictureNotification("Great, now bring it back to my rental place.", "CHAR_MECHANIC", 0, 1, "Mr Spoke", "");
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");


                                // The drop point (-1115, -1684, 4) is written out literally at
                                // each use below, so moving the destination means changing every
                                // copy.
                                cblip = World.CreateBlip(new Vector3(-1115f, -1684f, 4f));
                                cblip.Color = BlipColor.Blue;
                                cblip.Name = "Mr Spoke's Rentals";
                                cblip.ShowRoute = true;

                                // black2 drives the delivery loop; only the success path clears
                                // it, while failure paths leave the loop with break and rely on
                                // black being false to end the outer loop as well.
                                black2 = true;
                                // GetQuote is called before quote is read, and the previous text
                                // bar is removed from myPool before the new one is added, so the
                                // pool holds one value bar rather than a growing list.
                                GetQuote();
                                myPool.Remove(myTextBar);
                                myTextBar = new TextTimerBar("VALUE:", "~g~$" + quote.ToString());
                                myPool.Add(myTextBar);

                                while (black2)
                                {


                                    // The wanted-level loop removes cblip on each of its passes,
                                    // so the drop blip and its route are recreated here once the
                                    // player is no longer wanted.
                                    if (!(cblip.Exists()))
                                    {
                                        cblip = World.CreateBlip(new Vector3(-1115f, -1684f, 4f));
                                        cblip.Color = BlipColor.Blue;
                                        cblip.Name = "Mr Spoke's Rentals";
                                        cblip.ShowRoute = true;
                                    }

                                    // The value bar is drawn only while the player is more than 20
                                    // units from the drop point; at 25 units the bar shows, at 15
                                    // units the ground marker below is drawn instead.
                                    if ((Game.Player.Character.Position.DistanceTo(new Vector3(-1115f, -1684f, 4f))) > 20)
                                    {
                                        myPool.Draw();

                                    }

                                    // Refreshing the quote and text bar on every pass keeps the
                                    // shown value current while the player rides.
                                    GetQuote();
                                    myPool.Remove(myTextBar);
                                    myTextBar = new TextTimerBar("VALUE:", "~g~$" + quote.ToString());
                                    myPool.Add(myTextBar);

                                    // TickWhile is called once per delivery pass before the
                                    // wanted-level check.
                                    TickWhile();


                                    //*******************************COP FAILURE*************************************************

                                    while (Game.Player.WantedLevel > 0)
                                    {
                                        
                                        // break here exits only the wanted-level loop, not the
                                        // delivery loop; execution continues with the checks that
                                        // follow that loop.
                                        if (Game.Player.Character.IsDead)
                                        {

                                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "EXTREME1_STOP");
                                            Script.Wait(500);
                                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "EXTREME1_STOP");
                                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_START");
                                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_STOP");

                                            if (cblip.Exists())
                                            {
                                                cblip.Remove();
                                            }

                                            if (bikeBlip.Exists())
                                            {
                                                bikeBlip.Remove();
                                            }

                                            if (car.Exists())
                                            {
                                                car.Delete();
                                            }


                                            if (bikethief.Exists())
                                            {
                                                bikethief.Delete();
                                            }

                                            black = false;

                                            Globals.progress = 0;
                                            Script.Wait(2000);
                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                            UI.Notify("~b~Job: ~w~Job failed. You died.");
                                            break;
                                        }


                                        else
                                        if (!(Function.Call<bool>(Hash.IS_VEHICLE_DRIVEABLE, car)))
                                        {

                                            // A bike wrecked while the player is wanted fails the
                                            // job with the JOB FAILED shard and, like the death
                                            // case, leaves only the wanted-level loop.
                                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "EXTREME1_STOP");
                                            Script.Wait(500);
                                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "EXTREME1_STOP");
                                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_START");
                                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_STOP");

                                            if (cblip.Exists())
                                            {
                                                cblip.Remove();
                                            }
                                            if (bikeBlip.Exists())
                                            {
                                                bikeBlip.Remove();
                                            }
                                            if (car.Exists())
                                            {
                                                car.Delete();
                                            }


                                            if (bikethief.Exists())
                                            {
                                                bikethief.Delete();
                                            }



                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "ScreenFlash", "MissionFailedSounds", 1);
                                            NativeUI.BigMessageThread.MessageInstance.ShowColoredShard("JOB FAILED", "", NativeUI.HudColor.HUD_COLOUR_BLACK, NativeUI.HudColor.HUD_COLOUR_RED, 5000);

                                            black = false;



                                            Globals.progress = 0;
                                            Script.Wait(2000);
                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                            UI.Notify("~b~Job: ~w~Job failed. The bike was destroyed.");
                                            break;
                                        }
                                        

                                        else
                                        {


                                            // The same 20-unit rule as the delivery loop decides
                                            // whether the value bar is drawn while the player is
                                            // wanted.
                                            if ((Game.Player.Character.Position.DistanceTo(new Vector3(-1115f, -1684f, 4f))) > 20)
                                            {
                                                myPool.Draw();

                                            }

                                            // The quote and value bar keep updating while the
                                            // player is wanted, so the shown value stays live
                                            // during the chase.
                                            GetQuote();
                                            myPool.Remove(myTextBar);
                                            myTextBar = new TextTimerBar("VALUE:", "~g~$" + quote.ToString());
                                            myPool.Add(myTextBar);

                                            TickWhile();

                                            // Removing cblip on each wanted pass hides the drop
                                            // route until the wanted level reaches zero, when the
                                            // delivery loop puts it back.
                                            if (cblip.Exists())
                                            {
                                                cblip.Remove();
                                            }


                                            // The 5 ms wait yields to the game on every pass of
                                            // the wanted-level loop, which otherwise would not let
                                            // the game advance.
                                            Script.Wait(5);
                                            UI.ShowSubtitle("Lose the Cops.", 5000);






                                        }


                                    }

                                    //*************************END COP FAILURE**************************


                                    //************************DEATH FAILURE************************

                                    if (Game.Player.Character.IsDead)
                                    {

                                        // Death after the wanted-level loop ends the delivery
                                        // stage; cblip is removed here as well because the drop
                                        // blip exists in this stage.
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "EXTREME1_STOP");
                                        Script.Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "EXTREME1_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_STOP");

                                        if (cblip.Exists())
                                        {
                                            cblip.Remove();
                                        }

                                        if (bikeBlip.Exists())
                                        {
                                            bikeBlip.Remove();
                                        }

                                        if (car.Exists())
                                        {
                                            car.Delete();
                                        }


                                        if (bikethief.Exists())
                                        {
                                            bikethief.Delete();
                                        }

                                        black = false;

                                        Globals.progress = 0;
                                        Script.Wait(2000);
                                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                        UI.Notify("~b~Job: ~w~Job failed. You died.");
                                        break;
                                    }

                                    else
                                    

                        if (!(Function.Call<bool>(Hash.IS_VEHICLE_DRIVEABLE, car)))
                        {

                            // A bike wrecked during delivery fails the job with the same cleanup,
                            // also removing the drop blip.
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "EXTREME1_STOP");
                            Script.Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "EXTREME1_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_STOP");

                            if (cblip.Exists())
                            {
                                cblip.Remove();
                            }
                            if (bikeBlip.Exists())
                            {
                                bikeBlip.Remove();
                            }
                            if (car.Exists())
                            {
                                car.Delete();
                            }


                            if (bikethief.Exists())
                            {
                                bikethief.Delete();
                            }



                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "ScreenFlash", "MissionFailedSounds", 1);
                            NativeUI.BigMessageThread.MessageInstance.ShowColoredShard("JOB FAILED", "", NativeUI.HudColor.HUD_COLOUR_BLACK, NativeUI.HudColor.HUD_COLOUR_RED, 5000);

                            black = false;



                            Globals.progress = 0;
                            Script.Wait(2000);
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            UI.Notify("~b~Job: ~w~Job failed. The bike was destroyed.");
                            break;
                        }

                                    else
                                        
                                        
                                    {




                                        // This 5 ms wait is the yield for each normal delivery
                                        // pass when the player is neither dead, wanted nor on a
                                        // wrecked bike.
                                        Script.Wait(5);


                                        // Delivery counts once the player's own position is within
                                        // 3 units of the drop point; the distance is measured from
                                        // the player, not from the bike.
                                        droplocation = Game.Player.Character.Position.DistanceTo(new Vector3(-1115f, -1684f, 4f)) < 3;


                                        //Display Mission Objective.

                                        if ((Game.Player.Character.Position.DistanceTo(new Vector3(-1115f, -1684f, 4f))) > 20)
                                        {


                                            // Quotes are stripped from cargochoice so the subtitle
                                            // shows the plain bike name, e.g. Scorcher.
                                            UI.ShowSubtitle("Deliver the ~b~" + cargochoice.Replace("\"", string.Empty) + " ~w~to ~y~Mr Spoke's Rentals.", 5000);

                                        }

                                        //Add beams to rental shop for player to know where to bring the car back.
                                        if ((Game.Player.Character.Position.DistanceTo(new Vector3(-1115f, -1684f, 4f))) < 20)
                                        {
                                            // The ground height is the player's Z minus
                                            // HeightAboveGround; a player at Z 5.2 standing 1.0
                                            // above the ground gives Z 4.2 for the marker.
                                            Vector3 groundPos = Game.Player.Character.Position;
                                            groundPos.Z = Game.Player.Character.Position.Z - Game.Player.Character.HeightAboveGround;

                                            // The marker sits at the drop point's X and Y but at
                                            // the ground height found under the player, and is
                                            // drawn again on every pass because DrawMarker lasts
                                            // one frame.
                                            World.DrawMarker(MarkerType.VerticalCylinder, new Vector3(-1115f, -1684f, groundPos.Z), new Vector3(0, 0, 0), new Vector3(0f,
                                    0f, 0f), new Vector3(0.5f, 0.5f, 0.5f), Color.Blue, false, true, 2, false, "", "", false);
                                        }






                                        //Job state of MISSION COMPLETE***********************************************************************************



                                        if (droplocation)
                                        {
                                            // Success path: the music is stopped with the same
                                            // prepare, trigger and cancel sequence used by the
                                            // failure paths.
                                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "EXTREME1_STOP");
                                            Script.Wait(500);
                                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "EXTREME1_STOP");
                                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_START");
                                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "EXTREME1_STOP");

                                            // GetQuote runs once more before quote is shown in the
                                            // notification and added to the player's money below.
                                            GetQuote();




                                            Globals.progress = 0;

                                            // Both loop flags are cleared without a break, so the
                                            // delivery loop ends at its next condition check and
                                            // the outer loop right after it.
                                            black = false;
                                            black2 = false;



                                            // Guarded because the player may be on foot inside the
                                            // 3-unit radius, in which case there is no current
                                            // vehicle to stop.
                                            if (Game.Player.Character.CurrentVehicle != null)
                                            {
                                                Game.Player.Character.CurrentVehicle.Speed = 0;
                                            }
                                            Script.Wait(50);
                                            // The bike, rider and blips are deleted while the
                                            // screen is faded out, and the screen fades back in
                                            // only after that cleanup.
                                            Game.FadeScreenOut(1000);
                                            Script.Wait(1000);

                                            if (bikeBlip.Exists())
                                            {
                                                bikeBlip.Remove();
                                            }


                                            if (car.Exists())
                                            {
                                                car.Delete();
                                            }


                                            if (bikethief.Exists())
                                            {
                                                bikethief.Delete();
                                            }


                                            if (cblip.Exists())
                                            {
                                                cblip.Remove();
                                            }
                                            Script.Wait(1000);
                                            Game.FadeScreenIn(1000);
                                            Script.Wait(1000);
                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify",
                                            "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                                            // The JOB PASSED shard appears after the fade-in, and
                                            // the payout notification follows three seconds later.
                                            NativeUI.BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", NativeUI.HudColor.HUD_COLOUR_BLACK, NativeUI.HudColor.HUD_COLOUR_YELLOW, 5000);
                                            Script.Wait(3000);
                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                            // The notification shows quote, and that same value is
                                            // then added to the player's money.
                                            UI.Notify("~w~Simeon deposited ~g~$" + quote.ToString() + " ~w~in to your account.");
                                            Game.Player.Money += quote;




                                        }

                                    }



                                    #endregion
                                }

                            }

                  


                            }

                        
                        
                    }
                    

                }




            }

        }
    }
