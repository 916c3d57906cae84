/*
 * Runs a tanker heist as one blocking loop: each pass calls TickWhile, waits 5 ms, checks for
 * failure, then moves through a stage machine held in progress. Stage 0 picks one of 19 spawn
 * spots and creates a Phantom cab pulling a Tanker2 trailer, with a driver and an armed passenger.
 * Stage 1 waits for the player to take the cab with the trailer attached. Stages 2 to 4 require a
 * zero wanted level and guide the player to the lab point. Stage 5 plays a cutscene and pays out.
 * Each exit path sets black false, resets progress and Globals.progress to 0, and returns.
 */
using GTA;
using GTA.Math;
using GTA.Native;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using NativeUI;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Series
        /// </summary>
        public void SeriesMeth() //Random Series
        {
            // black is the loop flag; each of the three exit paths below clears it before
            // returning, so the while condition is never what ends a run.
            black = true;

            while (black)
            {
                // TickWhile runs once per pass, before any checks; the 5 ms Wait yields to the
                // game so other scripts and the frame can advance between passes.
                TickWhile();
                Wait(5);
                // The destroyed-vehicle check applies only once progress is at least 1, which
                // means stage 0 has already spawned Van in this run.
                if (Van != null && !(progress < 1))
                {
                    // Only the cab's IsDriveable is tested; a wrecked trailer on its own does not
                    // end the run here.
                    if (!Van.IsDriveable) //If the players car is destroyed, end the minigame
                    {
                        // Failure path. Flags and both progress counters are cleared first. Then
                        // every blip the run may have made is removed. Each removal has a null
                        // guard because this method assigns only g1 and g2, so the other g fields
                        // may be null.
                        black = false;
                        black2 = false;
                        black3 = false;
                        Globals.progress = 0;
                        progress = 0;
                        if (Van != null) { if (Van.CurrentBlip.Exists()) { Van.CurrentBlip.Remove(); } }
                        if (g1 != null) { if (g1.CurrentBlip.Exists()) { g1.CurrentBlip.Remove(); } }
                        if (g2 != null) { if (g2.CurrentBlip.Exists()) { g2.CurrentBlip.Remove(); } }
                        if (g3 != null) { if (g3.CurrentBlip.Exists()) { g3.CurrentBlip.Remove(); } }
                        if (g4 != null) { if (g4.CurrentBlip.Exists()) { g4.CurrentBlip.Remove(); } }
                        if (g5 != null) { if (g5.CurrentBlip.Exists()) { g5.CurrentBlip.Remove(); } }
                        if (g6 != null) { if (g6.CurrentBlip.Exists()) { g6.CurrentBlip.Remove(); } }
                        if (g7 != null) { if (g7.CurrentBlip.Exists()) { g7.CurrentBlip.Remove(); } }
                        if (g8 != null) { if (g8.CurrentBlip.Exists()) { g8.CurrentBlip.Remove(); } }
                        if (g9 != null) { if (g9.CurrentBlip.Exists()) { g9.CurrentBlip.Remove(); } }
                        if (g10 != null) { if (g10.CurrentBlip.Exists()) { g10.CurrentBlip.Remove(); } }
                        if (g11 != null) { if (g11.CurrentBlip.Exists()) { g11.CurrentBlip.Remove(); } }
                        if (g12 != null) { if (g12.CurrentBlip.Exists()) { g12.CurrentBlip.Remove(); } }
                        if (g13 != null) { if (g13.CurrentBlip.Exists()) { g13.CurrentBlip.Remove(); } }
                        if (g14 != null) { if (g14.CurrentBlip.Exists()) { g14.CurrentBlip.Remove(); } }
                        if (g15 != null) { if (g15.CurrentBlip.Exists()) { g15.CurrentBlip.Remove(); } }
                        if (g16 != null) { if (g16.CurrentBlip.Exists()) { g16.CurrentBlip.Remove(); } }
                        if (g17 != null) { if (g17.CurrentBlip.Exists()) { g17.CurrentBlip.Remove(); } }
                        if (g18 != null) { if (g18.CurrentBlip.Exists()) { g18.CurrentBlip.Remove(); } }
                        if (g19 != null) { if (g19.CurrentBlip.Exists()) { g19.CurrentBlip.Remove(); } }
                        if (g20 != null) { if (g20.CurrentBlip.Exists()) { g20.CurrentBlip.Remove(); } }
                        if (g21 != null) { if (g21.CurrentBlip.Exists()) { g21.CurrentBlip.Remove(); } }
                        // The 1000 ms fade-out hides the deletions below; the fade back in comes
                        // only after the area is cleared.
                        Game.FadeScreenOut(1000);
                        // Music is stopped by preparing GLOBAL_KILL_MUSIC, waiting 500 ms, and
                        // triggering it. Then the kill event and the RAMPAGE_2_START track from
                        // stage 0 are both cancelled. The other two exits repeat this sequence.
                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                        Wait(500);
                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "RAMPAGE_2_START");
                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                        // tblip is only created from stage 2 onward, so it may be null or already
                        // removed here.
                        if (tblip != null) { if (tblip.Exists()) { tblip.Remove(); } }
                        // These repeat resets already made at the top of this branch.
                        Globals.progress = 0;
                        black2 = false;
                        black = false;
                        // Peds within 80 units and vehicles within 60 units of Van.Position are
                        // deleted. Van's own position is at distance 0, so Van itself falls inside
                        // the vehicle radius.
                        foreach (Ped ped in World.GetNearbyPeds(Van.Position, 80f))
                        {
                            ped.Delete();
                        }
                        foreach (Vehicle Bvan in World.GetNearbyVehicles(Van.Position, 60f))
                        {
                            Bvan.Delete();
                        }
                        progress = 0;
                        // The waits give the 1000 ms fade-in time to finish before the failure
                        // sound and notification.
                        Wait(1000);
                        Game.FadeScreenIn(1000);
                        Wait(1000);
                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                        UI.Notify("~b~Heist: ~w~Heist failed, the vehicle was destroyed.");
                        return;
                    }
                }
                //AFTER CAR IS DESTROYED CHECK
                if (g1 != null)
                {
                    // A crew member's blip is removed once that ped is dead, and living peds keep
                    // theirs. The null check comes first so unassigned g fields are skipped.
                    if (g1.IsDead && g1.CurrentBlip.Exists())
                    {
                        g1.CurrentBlip.Remove();
                    }
                }
                if (g2 != null)
                {
                    if (g2.IsDead && g2.CurrentBlip.Exists())
                    {
                        g2.CurrentBlip.Remove();
                    }
                }
                if (g3 != null)
                {
                    if (g3.IsDead && g3.CurrentBlip.Exists())
                    {
                        g3.CurrentBlip.Remove();
                    }
                }
                if (g4 != null)
                {
                    if (g4.IsDead && g4.CurrentBlip.Exists())
                    {
                        g4.CurrentBlip.Remove();
                    }
                }
                if (g5 != null)
                {
                    if (g5.IsDead && g5.CurrentBlip.Exists())
                    {
                        g5.CurrentBlip.Remove();
                    }
                }
                if (g6 != null)
                {
                    if (g6.IsDead && g6.CurrentBlip.Exists())
                    {
                        g6.CurrentBlip.Remove();
                    }
                }
                if (g7 != null)
                {
                    if (g7.IsDead && g7.CurrentBlip.Exists())
                    {
                        g7.CurrentBlip.Remove();
                    }
                }
                if (g8 != null)
                {
                    if (g8.IsDead && g8.CurrentBlip.Exists())
                    {
                        g8.CurrentBlip.Remove();
                    }
                }
                if (g9 != null)
                {
                    if (g9.IsDead && g9.CurrentBlip.Exists())
                    {
                        g9.CurrentBlip.Remove();
                    }
                }
                if (g10 != null)
                {
                    if (g10.IsDead && g10.CurrentBlip.Exists())
                    {
                        g10.CurrentBlip.Remove();
                    }
                }
                if (g11 != null)
                {
                    if (g11.IsDead && g11.CurrentBlip.Exists())
                    {
                        g11.CurrentBlip.Remove();
                    }
                }
                if (g12 != null)
                {
                    if (g12.IsDead && g12.CurrentBlip.Exists())
                    {
                        g12.CurrentBlip.Remove();
                    }
                }
                if (g13 != null)
                {
                    if (g13.IsDead && g13.CurrentBlip.Exists())
                    {
                        g13.CurrentBlip.Remove();
                    }
                }
                if (g14 != null)
                {
                    if (g14.IsDead && g14.CurrentBlip.Exists())
                    {
                        g14.CurrentBlip.Remove();
                    }
                }
                if (g15 != null)
                {
                    if (g15.IsDead && g15.CurrentBlip.Exists())
                    {
                        g15.CurrentBlip.Remove();
                    }
                }
                if (g16 != null)
                {
                    if (g16.IsDead && g16.CurrentBlip.Exists())
                    {
                        g16.CurrentBlip.Remove();
                    }
                }
                if (g17 != null)
                {
                    if (g17.IsDead && g17.CurrentBlip.Exists())
                    {
                        g17.CurrentBlip.Remove();
                    }
                }
                if (g18 != null)
                {
                    if (g18.IsDead && g18.CurrentBlip.Exists())
                    {
                        g18.CurrentBlip.Remove();
                    }
                }
                if (g19 != null)
                {
                    if (g19.IsDead && g19.CurrentBlip.Exists())
                    {
                        g19.CurrentBlip.Remove();
                    }
                }
                if (g20 != null)
                {
                    if (g20.IsDead && g20.CurrentBlip.Exists())
                    {
                        g20.CurrentBlip.Remove();
                    }
                }
                // g21 is the last of the 21 crew fields checked each pass; in this method only g1
                // and g2 are ever assigned.
                if (g21 != null)
                {
                    if (g21.IsDead && g21.CurrentBlip.Exists())
                    {
                        g21.CurrentBlip.Remove();
                    }
                }
                //WHEN PLAYER IS DEAD CHECK
                if (Game.Player.Character.IsDead) //If the player is dead, end the minigame.
                {
                    black = false;
                    black2 = false;
                    black3 = false;
                    Globals.progress = 0;
                    progress = 0;
                    if (Van != null) { if (Van.CurrentBlip.Exists()) { Van.CurrentBlip.Remove(); } }
                    if (g1 != null) { if (g1.CurrentBlip.Exists()) { g1.CurrentBlip.Remove(); } }
                    if (g2 != null) { if (g2.CurrentBlip.Exists()) { g2.CurrentBlip.Remove(); } }
                    if (g3 != null) { if (g3.CurrentBlip.Exists()) { g3.CurrentBlip.Remove(); } }
                    if (g4 != null) { if (g4.CurrentBlip.Exists()) { g4.CurrentBlip.Remove(); } }
                    if (g5 != null) { if (g5.CurrentBlip.Exists()) { g5.CurrentBlip.Remove(); } }
                    if (g6 != null) { if (g6.CurrentBlip.Exists()) { g6.CurrentBlip.Remove(); } }
                    if (g7 != null) { if (g7.CurrentBlip.Exists()) { g7.CurrentBlip.Remove(); } }
                    if (g8 != null) { if (g8.CurrentBlip.Exists()) { g8.CurrentBlip.Remove(); } }
                    if (g9 != null) { if (g9.CurrentBlip.Exists()) { g9.CurrentBlip.Remove(); } }
                    if (g10 != null) { if (g10.CurrentBlip.Exists()) { g10.CurrentBlip.Remove(); } }
                    if (g11 != null) { if (g11.CurrentBlip.Exists()) { g11.CurrentBlip.Remove(); } }
                    if (g12 != null) { if (g12.CurrentBlip.Exists()) { g12.CurrentBlip.Remove(); } }
                    if (g13 != null) { if (g13.CurrentBlip.Exists()) { g13.CurrentBlip.Remove(); } }
                    if (g14 != null) { if (g14.CurrentBlip.Exists()) { g14.CurrentBlip.Remove(); } }
                    if (g15 != null) { if (g15.CurrentBlip.Exists()) { g15.CurrentBlip.Remove(); } }
                    if (g16 != null) { if (g16.CurrentBlip.Exists()) { g16.CurrentBlip.Remove(); } }
                    if (g17 != null) { if (g17.CurrentBlip.Exists()) { g17.CurrentBlip.Remove(); } }
                    if (g18 != null) { if (g18.CurrentBlip.Exists()) { g18.CurrentBlip.Remove(); } }
                    if (g19 != null) { if (g19.CurrentBlip.Exists()) { g19.CurrentBlip.Remove(); } }
                    if (g20 != null) { if (g20.CurrentBlip.Exists()) { g20.CurrentBlip.Remove(); } }
                    if (g21 != null) { if (g21.CurrentBlip.Exists()) { g21.CurrentBlip.Remove(); } }
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    Wait(500);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "RAMPAGE_2_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    if (tblip != null) { if (tblip.Exists()) { tblip.Remove(); } }
                    Globals.progress = 0;
                    black2 = false;
                    black = false;
                    // The cleanup radii match the wrecked-vehicle branch: 80 units for peds and 60
                    // for vehicles, both centred on Van.
                    foreach (Ped ped in World.GetNearbyPeds(Van.Position, 80f))
                    {
                        ped.Delete();
                    }
                    foreach (Vehicle Bvan in World.GetNearbyVehicles(Van.Position, 60f))
                    {
                        Bvan.Delete();
                    }
                    progress = 0;
                    return;
                }
                //BEGIN SERIES
                if (progress == 0)
                {
                    Wait(1000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                    NativeUI.BigMessageThread.MessageInstance.ShowSimpleShard("Heist", "Steal the Tanker.", 5000);
                    Wait(1000);
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "RAMPAGE_2_START");
                    Wait(1000);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "RAMPAGE_2_START");
                    // The briefing arrives as a picture message from the Trevor contact, followed
                    // by the text-arrival tone.
                    SendPictureNotification("Some hillbillies called the O'Neil Brothers, just got a large shipment of meth cooking ingredients. Bring a tanker of that stuff to Chef at the gas station.", "CHAR_TREVOR", 0, 1, "Trevor", "");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                    // Random.Next(1, 20) excludes the upper bound, so spot is 1 through 19.
                    // Exactly one of the nineteen branches fires and writes the cab position and
                    // heading into Globals.
                    Random r = new Random();
                    int spot = r.Next(1, 20);
                    if (spot == 1) { Globals.xpos = 1046.9235f; Globals.ypos = -2948.19f; Globals.zpos = 5.9008f; Globals.heading = 87.711f; }
                    if (spot == 2) { Globals.xpos = 279.8751f; Globals.ypos = -3080.424f; Globals.zpos = 5.7729f; Globals.heading = 313.3518f; }
                    if (spot == 3) { Globals.xpos = 2595.6467f; Globals.ypos = -458.9767f; Globals.zpos = 85.9379f; Globals.heading = 185.4398f; }
                    if (spot == 4) { Globals.xpos = 1592.8485f; Globals.ypos = 1281.5015f; Globals.zpos = 89.97003f; Globals.heading = 208.9571f; }
                    if (spot == 5) { Globals.xpos = -2522.891f; Globals.ypos = 3650.927f; Globals.zpos = 12.9333f; Globals.heading = 320.3764f; }
                    if (spot == 6) { Globals.xpos = 724.3615f; Globals.ypos = 2672.7573f; Globals.zpos = 41.5434f; Globals.heading = 283.7949f; }
                    if (spot == 7) { Globals.xpos = -2296.691f; Globals.ypos = 488.7148f; Globals.zpos = 174.1027f; Globals.heading = 345.9786f; }
                    if (spot == 8) { Globals.xpos = -1498.388f; Globals.ypos = 4958.6333f; Globals.zpos = 63.8576f; Globals.heading = 356.0392f; }
                    if (spot == 9) { Globals.xpos = -348.2121f; Globals.ypos = 6158.4575f; Globals.zpos = 31.4903f; Globals.heading = 46.1728f; }
                    if (spot == 10) { Globals.xpos = 506.3003f; Globals.ypos = -2983f; Globals.zpos = 6.0445f; Globals.heading = 267.2361f; }
                    if (spot == 11) { Globals.xpos = -1198.284f; Globals.ypos = -2042.786f; Globals.zpos = 13.9248f; Globals.heading = 332.4871f; }
                    if (spot == 12) { Globals.xpos = -987.1359f; Globals.ypos = -2087.561f; Globals.zpos = 10.7236f; Globals.heading = 132.744f; }
                    if (spot == 13) { Globals.xpos = 584.9401f; Globals.ypos = -2235.764f; Globals.zpos = 5.9867f; Globals.heading = 355.5132f; }
                    if (spot == 14) { Globals.xpos = -1484.3365f; Globals.ypos = 2696.9412f; Globals.zpos = 17.6436f; Globals.heading = 225.7466f; }
                    if (spot == 15) { Globals.xpos = -786.8795f; Globals.ypos = -1286.716f; Globals.zpos = 5.0004f; Globals.heading = 251.8915f; }
                    if (spot == 16) { Globals.xpos = 649.5881f; Globals.ypos = 614.3582f; Globals.zpos = 128.9111f; Globals.heading = 335.5367f; }
                    if (spot == 17) { Globals.xpos = -394.7628f; Globals.ypos = 1180.2505f; Globals.zpos = 325.4862f; Globals.heading = 71.3593f; }
                    if (spot == 18) { Globals.xpos = 1375.8246f; Globals.ypos = -740.6755f; Globals.zpos = 67.132f; Globals.heading = 76.1656f; }
                    if (spot == 19) { Globals.xpos = 94.5546f; Globals.ypos = -1932.215f; Globals.zpos = 20.7011f; Globals.heading = 46.3328f; }

                    // The trailer is placed 3.7 units lower in x and 6.7 units lower in y than the
                    // cab. For spot 1 that gives (1043.2235, -2954.89, 5.9008).
                    float bx = Globals.xpos - 3.7f;
                    float by = Globals.ypos - 6.7f;

                    // The model must be loaded before CreateVehicle. The loop polls every 50 ms
                    // and has no timeout.
                    new Model(VehicleHash.Tanker2).Request(); // Loads model into ram
                    while (!new Model(VehicleHash.Tanker2).IsLoaded) Script.Wait(50); // Wait for the model to load
                    // The trailer is given Globals.heading, while the cab below is created without
                    // a heading argument.
                    Trailer = World.CreateVehicle(VehicleHash.Tanker2, new Vector3(bx, by, Globals.zpos), Globals.heading); // Creates the vehicle

                    new Model(VehicleHash.Phantom).Request(); // Loads model into ram
                    while (!new Model(VehicleHash.Phantom).IsLoaded) Script.Wait(50); // Wait for the model to load
                    Van = World.CreateVehicle(VehicleHash.Phantom, new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); // Creates the vehicle
                    
                    // Both vehicles exist for 2000 ms before ATTACH_VEHICLE_TO_TRAILER joins the
                    // cab to the tanker.
                    Wait(2000);
                    
                    Function.Call(Hash.ATTACH_VEHICLE_TO_TRAILER, Van, Trailer, 1);

                    // The relationship group is referenced by the hash of its name and applied to
                    // g2 below; g1 is not placed in it.
                    int relationshipIndex = Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");

                    // g1 spawns at the cab and is warped into the driver seat. It gets driver
                    // ability 100 and a wander task at speed 20 with style value 447, so the cab
                    // moves before the player reaches it.
                    g1 = World.CreatePed(PedHash.Phantom01SMY, Van.Position);
                    g1.Heading = 312.3239f;
                    g1.Health = 100;
                    g1.SetIntoVehicle(Van, VehicleSeat.Driver);
                    Function.Call(Hash.SET_DRIVER_ABILITY, g1, 100f);
                    Function.Call(Hash.TASK_VEHICLE_DRIVE_WANDER, g1, Van, 20f, 447);
                    // The yellow gang-vehicle blip with a route marks the target until stage 1
                    // removes it.
                    Van.AddBlip();
                    Van.CurrentBlip.Sprite = BlipSprite.GangVehicle;
                    Van.CurrentBlip.Color = BlipColor.Yellow;
                    Van.CurrentBlip.ShowRoute = true;

                    // g2 spawns 10 units along x and 5 along y from the spot, then is warped into
                    // the passenger seat. It has health 250 and an assault rifle with 9999 rounds.
                    g2 = World.CreatePed(PedHash.Ballasog01GMY, new Vector3(Globals.xpos + 10f, Globals.ypos + 5f, Globals.zpos));
                    g2.Health = 250;
                    g2.Weapons.Give(WeaponHash.AssaultrifleMk2, 9999, true, true);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g2, relationshipIndex);
                    g2.SetIntoVehicle(Van, VehicleSeat.Passenger);

                    // The stages are sequential ifs, not else-ifs, so setting progress to 1 lets
                    // the stage 1 check run in this same pass.
                    progress = 1;
                }
                if (progress == 1)
                {
                    // The non-short-circuit | evaluates both sides. CurrentVehicle is null when
                    // the player is on foot, which compares unequal to Van and shows the prompt.
                    if ((Game.Player.Character.CurrentVehicle != Van | !Trailer.IsAttached()))
                    {
                        UI.ShowSubtitle("Steal the ~b~Tanker.", 5000);
                    }
                    // Moving on needs both conditions: the player in the cab and the trailer still
                    // attached. The cab blip is then removed and the run goes to stage 2.
                    if (Game.Player.Character.CurrentVehicle == Van && Trailer.IsAttached())
                    {
                        if (Van != null) { if (Van.CurrentBlip.Exists()) { Van.CurrentBlip.Remove(); } }
                        progress = 2;
                    }
                }
                if (progress == 2)
                {
                    // Stage 2 is a gate. The player sees the prompt until the wanted level drops
                    // to 0, and only then does the destination appear.
                    if (Game.Player.WantedLevel >= 1)
                    {
                        UI.ShowSubtitle("Lose the Cops.", 5000);
                    }
                    if (Game.Player.WantedLevel < 1)
                    {
                        // A new lab blip at (1376, 3607, 34) is created each time stage 2 is
                        // passed. Stages 3 and 4 remove it and fall back here whenever a wanted
                        // level appears, so the route returns once the player is clear.
                        tblip = World.CreateBlip(new Vector3(1376f, 3607f, 34f));
                        tblip.Color = BlipColor.Yellow;
                        tblip.Name = "Trevor's Meth Lab";
                        tblip.ShowRoute = true;
                        progress = 3;
                    }
                }
                if (progress == 3)
                {
                    // Any wanted level removes the lab blip and sends the run back to stage 2. The
                    // rest of this block still runs in the same pass.
                    if (!(Game.Player.WantedLevel < 1))
                    {
                        if (tblip != null) { if (tblip.Exists()) { tblip.Remove(); } }
                        progress = 2;
                    }
                    // Leaving the cab or losing the trailer adds a blue blip with a route to Van,
                    // but only if it has none. The lab route is hidden while the lab blip itself
                    // is kept.
                    if ((Game.Player.Character.CurrentVehicle != Van | !Trailer.IsAttached()))
                    {
                        UI.ShowSubtitle("Steal the ~b~Tanker.", 5000);
                        if (Van != null) { if (!Van.CurrentBlip.Exists()) { Van.AddBlip(); Van.CurrentBlip.Sprite = BlipSprite.GangVehicle; Van.CurrentBlip.Color = BlipColor.Blue; Van.CurrentBlip.ShowRoute = true; } }
                        if (tblip != null) { if (tblip.Exists()) { tblip.ShowRoute = false; } }
                    }
                    // Being back in the cab with the trailer attached removes the cab blip,
                    // restores the lab route and advances to stage 4.
                    if (Game.Player.Character.CurrentVehicle == Van && Trailer.IsAttached())
                    {
                        UI.ShowSubtitle("Deliver the ~b~Tanker ~w~to ~y~Trevor's meth lab.", 5000);
                        if (Van != null) { if (Van.CurrentBlip.Exists()) { Van.CurrentBlip.Remove(); } }
                        tblip.ShowRoute = true;
                        progress = 4;
                    }
                }
                // Stage 4 repeats stage 3's wanted and vehicle checks every pass. Here, regaining
                // the cab keeps the stage at 4 instead of advancing it.
                if (progress == 4)
                {
                    if (!(Game.Player.WantedLevel < 1))
                    {
                        if (tblip != null) { if (tblip.Exists()) { tblip.Remove(); } }
                        progress = 2;
                    }
                    if ((Game.Player.Character.CurrentVehicle != Van | !Trailer.IsAttached()))
                    {
                        UI.ShowSubtitle("Steal the ~b~Tanker.", 5000);
                        if (Van != null) { if (!Van.CurrentBlip.Exists()) { Van.AddBlip(); Van.CurrentBlip.Sprite = BlipSprite.GangVehicle; Van.CurrentBlip.Color = BlipColor.Blue; Van.CurrentBlip.ShowRoute = true; } }
                        if (tblip != null) { if (tblip.Exists()) { tblip.ShowRoute = false; } }
                    }
                    if (Game.Player.Character.CurrentVehicle == Van && Trailer.IsAttached())
                    {
                        UI.ShowSubtitle("Deliver the ~b~Tanker ~w~to ~y~Trevor's meth lab.", 5000);
                        if (Van != null) { if (Van.CurrentBlip.Exists()) { Van.CurrentBlip.Remove(); } }
                        tblip.ShowRoute = true;
                    }
                    // Arrival is measured from the player character's position, not the trailer's,
                    // within 10 units of the same point used for tblip.
                    bool checkpoint = Game.Player.Character.Position.DistanceTo(new Vector3(1376f, 3607f, 34f)) < 10f;
                    if (checkpoint == true)
                    {
                        // Setting the cab's speed to 0 stops it before the ending stage takes over
                        // in this same pass.
                        Van.Speed = 0f;
                        progress = 5;
                    }
                }
                //ENDING
                if (progress == 5)
                {
                    black = false;
                    black2 = false;
                    black3 = false;
                    Globals.progress = 0;
                    progress = 0;
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    Wait(500);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "RAMPAGE_2_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    if (tblip != null) { if (tblip.Exists()) { tblip.Remove(); } }
                    Wait(50);
                    // The screen stays faded out while the vehicles are removed and the cutscene
                    // entities are prepared; it fades back in after the cutscene starts.
                    Game.FadeScreenOut(1000);
                    Wait(1000);
                    // Van's position is saved before the 20-unit vehicle sweep. That sweep deletes
                    // Van itself at distance 0, so the later 80-unit cleanup can still use the
                    // delivery point.
                    Vector3 deliveredVanPos = Van.Position;
                    foreach (Vehicle Bvan in World.GetNearbyVehicles(deliveredVanPos, 20f))
                    {
                        Bvan.Delete();
                    }
                    // The player's current model and the Cletus01GMY model are both requested with
                    // a 10000 ms timeout. Then each is polled every 50 ms until loaded, before any
                    // cutscene entity is created.
                    Model currentOutfit = Game.Player.Character.Model;
                    currentOutfit.Request(10000);

                    Model IdealOutfit = (PedHash.Cletus01GMY);
                    IdealOutfit.Request(10000);

                    while (!currentOutfit.IsLoaded) { Wait(50); } while (!IdealOutfit.IsLoaded) { Wait(50); }
                    // saveOutfit runs on the player before any cutscene registration, and setOutit
                    // runs on the player twice after START_CUTSCENE.
                    saveOutfit(Game.Player.Character);
                    // Three Cletus01GMY peds are created at the player's position and made fully
                    // transparent with alpha 0. Their only role is to be registered in the
                    // cutscene slots below.
                    cutscene1 = World.CreatePed(PedHash.Cletus01GMY, Game.Player.Character.Position);
                    cutscene2 = World.CreatePed(PedHash.Cletus01GMY, Game.Player.Character.Position);
                    cutscene3 = World.CreatePed(PedHash.Cletus01GMY, Game.Player.Character.Position);
                    Function.Call(Hash.SET_ENTITY_ALPHA, cutscene1, 0, false);
                    Function.Call(Hash.SET_ENTITY_ALPHA, cutscene2, 0, false);
                    Function.Call(Hash.SET_ENTITY_ALPHA, cutscene3, 0, false);

                    // The cutscene is requested by name and given a fixed 1500 ms, with no check
                    // of its load state, before the entities are registered.
                    Function.Call(Hash.REQUEST_CUTSCENE, "mph_nar_met_ext");
                    Wait(1500);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene1, "MP_2", 0, Game.Player.Character.Model, 64);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene2, "MP_3", 0, Game.Player.Character.Model, 64);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene3, "MP_4", 0, Game.Player.Character.Model, 64);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, Game.Player.Character, "MP_1", 0, Game.Player.Character.Model, 64);

                    Wait(250);
                    // START_CUTSCENE is called with 8, and the wait loop below polls
                    // IS_CUTSCENE_PLAYING every 50 ms until it returns false.
                    Function.Call(Hash.START_CUTSCENE, 8);
                    Wait(100);

                    setOutit(Game.Player.Character);
                    setOutit(Game.Player.Character);
                    // The fade-in comes after both outfit calls, so the player is not visible
                    // while they run.
                    Game.FadeScreenIn(1000);
                    while (Function.Call<bool>(Hash.IS_CUTSCENE_PLAYING, 8))
                    {
                        Wait(50);
                    }

                    cutscene1.Delete();
                    cutscene2.Delete();
                    cutscene3.Delete();

                    Wait(1000);
                    // The pass sound and a black-and-yellow shard shown for 5000 ms mark success
                    // before the payout.
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                    NativeUI.BigMessageThread.MessageInstance.ShowColoredShard("HEIST PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);

                    Wait(3000);
                    // Next(5000, 10000) yields 5000 through 9999. The same value is shown in the
                    // notification and added to the player's money.
                    Random rm = new Random();
                    int moneyrandom = rm.Next(5000, 10000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                    UI.Notify("~w~Trevor deposited ~g~$" + moneyrandom + " ~w~in to your account.");
                    Game.Player.Money += moneyrandom;
                    // A final area cleanup around where the vehicle stood on delivery, this time
                    // clearing vehicles within 80 units instead of 60, and peds other than the player.
                    foreach (Ped ped in World.GetNearbyPeds(deliveredVanPos, 80f))
                    {
                        if (ped != Game.Player.Character) ped.Delete();
                    }
                    foreach (Vehicle Bvan in World.GetNearbyVehicles(deliveredVanPos, 80f))
                    {
                        Bvan.Delete();
                    }
                    // These repeat the resets made at the start of the ending. The return then
                    // leaves the loop, since the while condition is not checked again before
                    // exiting.
                    black = false;
                    black2 = false;
                    black3 = false;
                    Globals.progress = 0;
                    progress = 0;
                    return;
                }
                //End of code for minigame
            }
        }
    }
}
