/*
 * Runs a timed job to distract the police. It announces the job, picks one of ten fixed map points
 * at random and marks it with a radius blip and a route. The player must stay within 150 units of
 * that point and keep a wanted level until a five-minute countdown runs out, which pays $10000,
 * and dying at any stage fails the job. The countdown only moves while the player is in range and
 * wanted, because the loops that wait for those two conditions come before the tick code. The
 * target point is kept in Globals, and black, black2 and Globals.progress are cleared whenever the
 * job ends.
 */
using System;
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
        /// Blocks the calling script until the job ends. Each Wait call hands control back to the
        /// game for the given milliseconds, so the polling loops below let the game keep running
        /// between checks.
        /// </summary>
        public void Distract()
        {
            // A pause of one second comes before the alert sound, the shard and each music step.
            // The music event is prepared first and only triggered a second later.
            Wait(1000);
            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
            BigMessageThread.MessageInstance.ShowSimpleShard("Distract Cops", "Distract the Cops for Lester.", 5000);
            Wait(1000);
            Function.Call(Hash.PREPARE_MUSIC_EVENT, "EXTREME1_START");
            Wait(1000);
            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "EXTREME1_START");
            // Each branch below keeps the same heading and changes only x, y and z.
            Random rnd = new Random();
            int landing = rnd.Next(1, 11); // creates a number between 1 and 10
            // These are ten separate ifs, and exactly one of them matches because landing is
            // always between 1 and 10. For example, landing 4 puts the target at (-1060, -1028,
            // 3).
            if (landing == 1)
            {
                Globals.xpos = 1440;
                Globals.ypos = -2135;
                Globals.zpos = 60;
                Globals.heading = 87.711f;
            }
            if (landing == 2)
            {
                Globals.xpos = 233;
                Globals.ypos = -1725;
                Globals.zpos = 30;
                Globals.heading = 87.711f;
            }
            if (landing == 3)
            {
                Globals.xpos = -403;
                Globals.ypos = -1207;
                Globals.zpos = 38;
                Globals.heading = 87.711f;
            }
            if (landing == 4)
            {
                Globals.xpos = -1060;
                Globals.ypos = -1028;
                Globals.zpos = 3;
                Globals.heading = 87.711f;
            }
            if (landing == 5)
            {
                Globals.xpos = -2152;
                Globals.ypos = -329;
                Globals.zpos = 14;
                Globals.heading = 87.711f;
            }
            if (landing == 6)
            {
                Globals.xpos = -1651;
                Globals.ypos = 214;
                Globals.zpos = 61;
                Globals.heading = 87.711f;
            }
            if (landing == 7)
            {
                Globals.xpos = -527;
                Globals.ypos = 662;
                Globals.zpos = 142;
                Globals.heading = 87.711f;
            }
            if (landing == 8)
            {
                Globals.xpos = -27;
                Globals.ypos = -747;
                Globals.zpos = 45;
                Globals.heading = 87.711f;
            }
            if (landing == 9)
            {
                Globals.xpos = 1292;
                Globals.ypos = -649;
                Globals.zpos = 69;
                Globals.heading = 87.711f;
            }
            if (landing == 10)
            {
                Globals.xpos = 978;
                Globals.ypos = -3143;
                Globals.zpos = 6;
                Globals.heading = 87.711f;
            }
            // The blip covers a 1000-unit radius around the target. The checks below count the
            // player as on site only within 150 units of its centre, so being inside the blip
            // circle is not enough.
            var blip = Function.Call<Blip>(Hash.ADD_BLIP_FOR_RADIUS, Globals.xpos, Globals.ypos, Globals.zpos, 1000f);
            blip.Alpha = 175;
            blip.Sprite = BlipSprite.PoliceOfficer;
            blip.Color = (BlipColor)50;
            blip.Name = "Distraction";
            // Draws a GPS route to the centre of the blip.
            blip.ShowRoute = true;
            // Lester's message arrives as a picture notification with the CHAR_LESTER contact
            // image, followed by the phone text tone.
            SendPictureNotification("Cause as much trouble as you can, for as long as we need, and you'll get paid.", "CHAR_LESTER", 0, 1, "Lester", "");
            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
            // time is the countdown in seconds, where 300 means five minutes, and it alone decides
            // when the job passes. timenote2 holds only the seconds shown on the bar; it starts at
            // 60 so the first tick makes it 59. timenote holds the game time of the last tick in
            // milliseconds.
            time = 300;
            timenote2 = 60;
            timenote = Game.GameTime;
            // black keeps the outer loop running. Every ending path sets it to false, so the
            // method returns once the inner loop breaks.
            black = true;
            while (black)
            {
                TickWhile();
                Wait(5);
                {
                    // While the player is more than 150 units away, they only get a reminder of
                    // where to go. The timer bar is not drawn and the countdown does not move.
                    if (Game.Player.Character.Position.DistanceTo(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)) > 150)
                    {
                        UI.ShowSubtitle("Go to the ~y~location ~w~marked on your map.", 5000);
                    }
                    // At exactly 150 units neither branch runs, and the outer loop simply polls
                    // again.
                    if (Game.Player.Character.Position.DistanceTo(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)) < 150)
                    {
                        // This is the main job loop and runs while the player is in range. Each
                        // pass ticks the clock, rebuilds and draws the timer bar, waits for a
                        // wanted level, and checks for death and for the end of the countdown.
                        while (Game.Player.Character.Position.DistanceTo(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)) < 150)
                        {
                            // This failure path is repeated at each waiting point below. It kills
                            // the music, removes the blip if it still exists, clears the job flags
                            // and progress, then shows the failure notice after two seconds.
                            // Setting black to false is what stops the outer loop.
                            if (Game.Player.Character.IsDead)
                            {
                                Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                Wait(500);
                                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "TRV4_START");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                if (blip.Exists())
                                {
                                    blip.Remove();
                                }
                                black = false;
                                black2 = false;
                                Globals.progress = 0;
                                Wait(2000);
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                UI.Notify("~b~Job: ~w~Job failed. You died.");
                                break;
                            }
                            // This runs only if the player left the zone after the loop condition
                            // was checked. It holds here and repeats the reminder until the player
                            // returns.
                            while (Game.Player.Character.Position.DistanceTo(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)) > 150)
                            {
                                TickWhile();
                                if (Game.Player.Character.IsDead)
                                {
                                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                    Wait(500);
                                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "TRV4_START");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                    if (blip.Exists())
                                    {
                                        blip.Remove();
                                    }
                                    black = false;
                                    black2 = false;
                                    Globals.progress = 0;
                                    Wait(2000);
                                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                    UI.Notify("~b~Job: ~w~Job failed. You died.");
                                    break;
                                }
                                Wait(5);
                                UI.ShowSubtitle("Go to the ~y~location ~w~marked on your map.", 5000);
                            }
                            // Steps the clock at most once per game second. timenote restarts from
                            // the current game time, so a late frame takes off only one second and
                            // the countdown never skips ahead. For example, with timenote at
                            // 10000, a GameTime of 11001 gives time 299, timenote2 59 and timenote
                            // 11001.
                            if (Game.GameTime > timenote + 1000)
                            {
                                timenote = Game.GameTime;
                                time -= 1;
                                timenote2 -= 1;
                            }
                            // After the display reaches zero seconds it shows 59 next, so 4:59
                            // follows 5:00, then 3:59 follows 4:00 the next time round, and so on.
                            if (timenote2 < 0)
                            {
                                timenote2 = 59;
                            }
                            // The bar is removed and recreated on every pass so it shows the
                            // current text. The ranges below choose the minutes digit from time.
                            // For example, after 100 ticks, time is 200 and timenote2 is 20, so
                            // the third range builds "3:20".
                            if (time < 1)
                            {
                                myPool.Remove(myTextBar);
                                myTextBar = new TextTimerBar("TIME LEFT:", "0:00");
                                myPool.Add(myTextBar);
                            }
                            if (time < 60)
                            {
                                myPool.Remove(myTextBar);
                                myTextBar = new TextTimerBar("TIME LEFT:", "0:" + timenote2);
                                myPool.Add(myTextBar);
                            }
                            // Each range covers 60 seconds of time. timenote2 wraps to 59 on the
                            // same tick that time leaves a range, so both move to the next minute
                            // together.
                            if (time >= 60 && time <= 120 - 1)
                            {
                                myPool.Remove(myTextBar);
                                myTextBar = new TextTimerBar("TIME LEFT:", "1:" + timenote2);
                                myPool.Add(myTextBar);
                            }
                            if (time >= 120 && time <= 180 - 1)
                            {
                                myPool.Remove(myTextBar);
                                myTextBar = new TextTimerBar("TIME LEFT:", "2:" + timenote2);
                                myPool.Add(myTextBar);
                            }
                            if (time >= 180 && time <= 240 - 1)
                            {
                                myPool.Remove(myTextBar);
                                myTextBar = new TextTimerBar("TIME LEFT:", "3:" + timenote2);
                                myPool.Add(myTextBar);
                            }
                            if (time >= 240 && time <= 300 - 1)
                            {
                                myPool.Remove(myTextBar);
                                myTextBar = new TextTimerBar("TIME LEFT:", "4:" + timenote2);
                                myPool.Add(myTextBar);
                            }
                            // time equals 300 only before the first tick, while timenote2 is still
                            // 60. That is why this case writes "5:00" as fixed text.
                            if (time == 300)
                            {
                                myPool.Remove(myTextBar);
                                myTextBar = new TextTimerBar("TIME LEFT:", "5:00");
                                myPool.Add(myTextBar);
                            }
                            // Draws the pool, which holds the single timer bar.
                            myPool.Draw();
                            TickWhile();
                            Wait(1);
                            // This check and the later failure checks also take the timer bar out
                            // of the pool before running the same reset.
                            if (Game.Player.Character.IsDead)
                            {
                                myPool.Remove(myTextBar);
                                Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                Wait(500);
                                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "TRV4_START");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                if (blip.Exists())
                                {
                                    blip.Remove();
                                }
                                black = false;
                                black2 = false;
                                Globals.progress = 0;
                                Wait(2000);
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                UI.Notify("~b~Job: ~w~Job failed. You died.");
                                break;
                            }
                            // Holds here while the player has no wanted level and shows the
                            // wanted-level prompt. The clock stops during this time because the
                            // tick code above is not reached.
                            while (Game.Player.WantedLevel < 1)
                            {
                                if (Game.Player.Character.IsDead)
                                {
                                    myPool.Remove(myTextBar);
                                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                    Wait(500);
                                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "TRV4_START");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                    if (blip.Exists())
                                    {
                                        blip.Remove();
                                    }
                                    black = false;
                                    black2 = false;
                                    Globals.progress = 0;
                                    Wait(2000);
                                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                    UI.Notify("~b~Job: ~w~Job failed. You died.");
                                    break;
                                }
                                TickWhile();
                                // If the player leaves the zone while not wanted, this nested hold
                                // waits for them to return before the wanted prompt resumes.
                                while (Game.Player.Character.Position.DistanceTo(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)) > 150)
                                {
                                    TickWhile();
                                    if (Game.Player.Character.IsDead)
                                    {
                                        myPool.Remove(myTextBar);
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "TRV4_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                        if (blip.Exists())
                                        {
                                            blip.Remove();
                                        }
                                        black = false;
                                        black2 = false;
                                        Globals.progress = 0;
                                        Wait(2000);
                                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                        UI.Notify("~b~Job: ~w~Job failed. You died.");
                                        break;
                                    }
                                    Wait(5);
                                    UI.ShowSubtitle("Go to the ~y~location ~w~marked on your map.", 5000);
                                }
                                // Death is checked again after the return hold, because a break
                                // inside that hold only leaves the hold itself.
                                if (Game.Player.Character.IsDead)
                                {
                                    myPool.Remove(myTextBar);
                                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                    Wait(500);
                                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "TRV4_START");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                    if (blip.Exists())
                                    {
                                        blip.Remove();
                                    }
                                    black = false;
                                    black2 = false;
                                    Globals.progress = 0;
                                    Wait(2000);
                                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                    UI.Notify("~b~Job: ~w~Job failed. You died.");
                                    break;
                                }
                                Wait(5);
                                UI.ShowSubtitle("Get a ~b~wanted level ~w~and keep it for the duration of the ~y~timer.", 5000);
                            }
                            // Once the player is wanted, the prompt changes to keeping the level.
                            // If they lose it later, the hold above catches them again on the next
                            // pass.
                            if (Game.Player.WantedLevel >= 1 && time > 0)
                            {
                                UI.ShowSubtitle("Keep your ~b~wanted level ~w~for the duration of the ~y~timer.", 5000);
                            }
                            // This success path is reached only after 300 ticks, which is about
                            // five minutes of game time spent in range and wanted. It clears the
                            // same state as a failure, shows the pass shard, pays out and breaks
                            // out; with black set to false, the method then returns.
                            if (time < 1)
                            {
                                myPool.Remove(myTextBar);
                                Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                Wait(500);
                                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "TRV4_START");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                                if (blip.Exists())
                                {
                                    blip.Remove();
                                }
                                black = false;
                                black2 = false;
                                Globals.progress = 0;
                                Wait(50);
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                                NativeUI.BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                                Wait(3000);
                                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                UI.Notify("~w~Lester deposited ~g~$10000 ~w~in to your account.");
                                // The payout is added directly to the player's money and matches
                                // the amount in the notification.
                                Game.Player.Money += 10000;
                                break;
                            }
                        }
                    }
                }
            }
        }
    }
}
