/*
 * Runs a whole delivery mission as one blocking loop that yields to the game with Wait and returns
 * only when the mission fails or ends. Each pass first calls TickWhile, then checks the two
 * failure cases (the Mule can no longer be driven, or the player is dead) and then steps through a
 * stage number held in progress. The stages are: spawn the Mule and its escort at a random spot,
 * wait for the player to board, wait for a clear wanted level, drive to the drop-off, and finally
 * play the closing cutscene and pay out. Every exit path clears the loop flags, resets both
 * progress and Gestures.Globals.progress to 0, stops the mission music, removes the drop-off blip
 * and deletes peds and vehicles around the mission vehicles. Van, Convoy, tblip and the g-prefixed
 * peds are class fields, so they keep their values between passes and between runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using GTA;
using GTA.Native;
using System.Drawing;
using GTA.Math;
using NativeUI;

namespace Gestures
{
    public partial class Gestures : GTA.Script
    {
        /// <summary>
        /// Must be called from the script's own execution flow, because it blocks on Wait calls
        /// until the mission returns. Setting black to false elsewhere ends the loop after the
        /// current pass without any of the cleanup below.
        /// </summary>
        public void SeriesFunding()
        {
            // The loop runs while black is true, and every return path below sets it back to false
            // before leaving.
            black = true;
            while (black)
            {
                // A short wait of 5 ms keeps each pass brief, so the stage checks below react
                // almost every frame.
                TickWhile();
                Wait(5);
                if (Van != null)
                {
                    // The progress >= 1 test limits the failure check to after stage 0 has created
                    // the Mule in this run. Van is never set to null in this method, so it may
                    // still hold the vehicle from an earlier run.
                    if (progress >= 1)
                    {
                        if (!Van.IsDriveable)
                        {

                            // The same null and Exists guard is repeated for every tracked entity,
                            // so a blip is removed only where one is actually attached.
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
                            // The kill-music event is prepared, given 500 ms and then triggered.
                            // Both mission music events are then cancelled so that none stays
                            // queued after the mission.
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "RE6_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");

                            // The drop-off blip exists only from stage 2 onward, so it can still
                            // be null if the Mule is wrecked before the player boards it.
                            if (tblip != null)
                            {
                                if (tblip.Exists())
                                {
                                    tblip.Remove();
                                }
                            }

                            // Both the shared Globals counter and this class's own progress (reset
                            // again further down) go back to 0, so the next call starts again at
                            // the spawn stage.
                            Gestures.Globals.progress = 0;
                            black2 = false;
                            black = false;

                            // On this failure path the cleanup radius is 20 m around the Mule and
                            // 20 m around the escort. The player-death path below uses larger
                            // radii.
                            GTA.Ped[] nearbyPeds4 = GTA.World.GetNearbyPeds(Van.Position, 20);
                            foreach (GTA.Ped ped in nearbyPeds4)
                            {
                                ped.Delete();
                            }
                            var vehiclesNearVan = GTA.World.GetNearbyVehicles(Van.Position, 20);
                            foreach (GTA.Vehicle vehicle in vehiclesNearVan) { vehicle.Delete(); }

                            // Convoy is checked for null and existence before its position is
                            // read, because the escort may already be gone.
                            if (Convoy != null)
                            {
                                if (Convoy.Exists())
                                {
                                    GTA.Ped[] nearbyPeds8 = GTA.World.GetNearbyPeds(Convoy.Position, 20);
                                    foreach (GTA.Ped ped in nearbyPeds8)
                                    {
                                        ped.Delete();
                                    }
                                    var vehiclesNearConvoy = GTA.World.GetNearbyVehicles(Convoy.Position, 20);
                                    foreach (GTA.Vehicle vehicle in vehiclesNearConvoy) { vehicle.Delete(); }
                                }
                            }
                            progress = 0;
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            // This is the only failure path that tells the player why the mission
                            // ended. The death path exits silently.
                            GTA.UI.Notify("~b~Heist: ~w~Heist failed, the van was destroyed.");
                            return;
                        }
                    }
                }
                // Each pass, any of the tracked peds that has died loses its map blip, while
                // living ones keep theirs.
                if (g1 != null) { if (g1.IsDead && g1.CurrentBlip.Exists()) { g1.CurrentBlip.Remove(); } }
                if (g2 != null) { if (g2.IsDead && g2.CurrentBlip.Exists()) { g2.CurrentBlip.Remove(); } }
                if (g3 != null) { if (g3.IsDead && g3.CurrentBlip.Exists()) { g3.CurrentBlip.Remove(); } }
                if (g4 != null) { if (g4.IsDead && g4.CurrentBlip.Exists()) { g4.CurrentBlip.Remove(); } }
                if (g5 != null) { if (g5.IsDead && g5.CurrentBlip.Exists()) { g5.CurrentBlip.Remove(); } }
                if (g6 != null) { if (g6.IsDead && g6.CurrentBlip.Exists()) { g6.CurrentBlip.Remove(); } }
                if (g7 != null) { if (g7.IsDead && g7.CurrentBlip.Exists()) { g7.CurrentBlip.Remove(); } }
                if (g8 != null) { if (g8.IsDead && g8.CurrentBlip.Exists()) { g8.CurrentBlip.Remove(); } }
                if (g9 != null) { if (g9.IsDead && g9.CurrentBlip.Exists()) { g9.CurrentBlip.Remove(); } }
                if (g10 != null) { if (g10.IsDead && g10.CurrentBlip.Exists()) { g10.CurrentBlip.Remove(); } }
                if (g11 != null) { if (g11.IsDead && g11.CurrentBlip.Exists()) { g11.CurrentBlip.Remove(); } }
                if (g12 != null) { if (g12.IsDead && g12.CurrentBlip.Exists()) { g12.CurrentBlip.Remove(); } }
                if (g13 != null) { if (g13.IsDead && g13.CurrentBlip.Exists()) { g13.CurrentBlip.Remove(); } }
                if (g14 != null) { if (g14.IsDead && g14.CurrentBlip.Exists()) { g14.CurrentBlip.Remove(); } }
                if (g15 != null) { if (g15.IsDead && g15.CurrentBlip.Exists()) { g15.CurrentBlip.Remove(); } }
                if (g16 != null) { if (g16.IsDead && g16.CurrentBlip.Exists()) { g16.CurrentBlip.Remove(); } }
                if (g17 != null) { if (g17.IsDead && g17.CurrentBlip.Exists()) { g17.CurrentBlip.Remove(); } }
                if (g18 != null) { if (g18.IsDead && g18.CurrentBlip.Exists()) { g18.CurrentBlip.Remove(); } }
                if (g19 != null) { if (g19.IsDead && g19.CurrentBlip.Exists()) { g19.CurrentBlip.Remove(); } }
                if (g20 != null) { if (g20.IsDead && g20.CurrentBlip.Exists()) { g20.CurrentBlip.Remove(); } }
                if (g21 != null) { if (g21.IsDead && g21.CurrentBlip.Exists()) { g21.CurrentBlip.Remove(); } }

                // Player death is checked at every stage, including stage 0 before anything has
                // been spawned in this run.
                if (GTA.Game.Player.Character.IsDead)
                {

                    // This is the same blip, music and flag teardown as the vehicle-failure path.
                    // It differs only in the cleanup radii and in the missing notification.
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
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "RE6_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");

                    if (tblip != null)
                    {
                        if (tblip.Exists())
                        {
                            tblip.Remove();
                        }
                    }

                    Gestures.Globals.progress = 0;
                    black2 = false;
                    black = false;

                    // Peds within 80 m and vehicles within 60 m of the Mule are deleted, followed
                    // by peds and vehicles within 80 m of the escort.
                    GTA.Ped[] nearbyPeds = GTA.World.GetNearbyPeds(Van.Position, 80);
                    foreach (GTA.Ped ped in nearbyPeds)
                    {
                        ped.Delete();
                    }
                    var vehiclesNearVan = GTA.World.GetNearbyVehicles(Van.Position, 60);
                    foreach (GTA.Vehicle vehicle in vehiclesNearVan) { vehicle.Delete(); }

                    GTA.Ped[] nearbyPeds1 = GTA.World.GetNearbyPeds(Convoy.Position, 80);
                    foreach (GTA.Ped ped in nearbyPeds1)
                    {
                        ped.Delete();
                    }
                    var vehiclesNearConvoy = GTA.World.GetNearbyVehicles(Convoy.Position, 80);
                    foreach (GTA.Vehicle vehicle in vehiclesNearConvoy) { vehicle.Delete(); }

                    // Returning here skips the stage checks below, so nothing from this pass runs
                    // after the reset.
                    progress = 0;
                    return;
                }

                // The stage blocks are separate if statements rather than an else chain. A stage
                // set inside one block is therefore handled by the next block in the same pass;
                // for example, stage 0 sets progress to 1 and the stage 1 check runs right away.
                if (progress == 0)
                {
                    // The opening sound, banner, music and phone message are spaced with
                    // one-second waits. During these waits no failure checks run.
                    Wait(1000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", true);
                    BigMessageThread.MessageInstance.ShowSimpleShard("Heist", "Steal the Mule loaded with product.", 5000);
                    Wait(1000);
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "RE6_START");
                    Wait(1000);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "RE6_START");
                    SendPictureNotification($"After all that hard work crowd funding the business, it's time to make some money. Steal the Mule loaded with product.", "CHAR_TREVOR", 0, 1, "Trevor", $"");
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                    Random rnd = new Random();
                    // Random.Next excludes its upper bound, so spot is in 1..19 and each of the 19
                    // spots below is chosen with equal chance.
                    int spot = rnd.Next(1, 20);
                    // Each spot stores a position and a heading in Gestures.Globals. Exactly one
                    // branch matches, because spot is always in 1..19.
                    if (spot == 1)
                    {
                        Gestures.Globals.xpos = 1046.9235F;
                        Gestures.Globals.ypos = -2948.19F;
                        Gestures.Globals.zpos = 5.9008F;
                        Gestures.Globals.heading = 87.711F;
                    }
                    if (spot == 2)
                    {
                        Gestures.Globals.xpos = 279.8751F;
                        Gestures.Globals.ypos = -3080.424F;
                        Gestures.Globals.zpos = 5.7729F;
                        Gestures.Globals.heading = 313.3518F;
                    }
                    if (spot == 3)
                    {
                        Gestures.Globals.xpos = 2595.6467F;
                        Gestures.Globals.ypos = -458.9767F;
                        Gestures.Globals.zpos = 85.9379F;
                        Gestures.Globals.heading = 185.4398F;
                    }
                    if (spot == 4)
                    {
                        Gestures.Globals.xpos = 1592.8485F;
                        Gestures.Globals.ypos = 1281.5015F;
                        Gestures.Globals.zpos = 89.97003F;
                        Gestures.Globals.heading = 208.9571F;
                    }
                    if (spot == 5)
                    {
                        Gestures.Globals.xpos = -2522.891F;
                        Gestures.Globals.ypos = 3650.927F;
                        Gestures.Globals.zpos = 12.9333F;
                        Gestures.Globals.heading = 320.3764F;
                    }
                    if (spot == 6)
                    {
                        Gestures.Globals.xpos = 724.3615F;
                        Gestures.Globals.ypos = 2672.7573F;
                        Gestures.Globals.zpos = 41.5434F;
                        Gestures.Globals.heading = 283.7949F;
                    }
                    if (spot == 7)
                    {
                        Gestures.Globals.xpos = -2296.691F;
                        Gestures.Globals.ypos = 488.7148F;
                        Gestures.Globals.zpos = 174.1027F;
                        Gestures.Globals.heading = 345.9786F;
                    }
                    if (spot == 8)
                    {
                        Gestures.Globals.xpos = -1498.388F;
                        Gestures.Globals.ypos = 4958.6333F;
                        Gestures.Globals.zpos = 63.8576F;
                        Gestures.Globals.heading = 356.0392F;
                    }
                    if (spot == 9)
                    {
                        Gestures.Globals.xpos = -348.2121F;
                        Gestures.Globals.ypos = 6158.4575F;
                        Gestures.Globals.zpos = 31.4903F;
                        Gestures.Globals.heading = 46.1728F;
                    }
                    if (spot == 10)
                    {
                        Gestures.Globals.xpos = 506.3003F;
                        Gestures.Globals.ypos = -2983F;
                        Gestures.Globals.zpos = 6.0445F;
                        Gestures.Globals.heading = 267.2361F;
                    }
                    if (spot == 11)
                    {
                        Gestures.Globals.xpos = -1198.284F;
                        Gestures.Globals.ypos = -2042.786F;
                        Gestures.Globals.zpos = 13.9248F;
                        Gestures.Globals.heading = 332.4871F;
                    }
                    if (spot == 12)
                    {
                        Gestures.Globals.xpos = -987.1359F;
                        Gestures.Globals.ypos = -2087.561F;
                        Gestures.Globals.zpos = 10.7236F;
                        Gestures.Globals.heading = 132.744F;
                    }
                    if (spot == 13)
                    {
                        Gestures.Globals.xpos = 584.9401F;
                        Gestures.Globals.ypos = -2235.764F;
                        Gestures.Globals.zpos = 5.9867F;
                        Gestures.Globals.heading = 355.5132F;
                    }
                    if (spot == 14)
                    {
                        Gestures.Globals.xpos = -1484.3365F;
                        Gestures.Globals.ypos = 2696.9412F;
                        Gestures.Globals.zpos = 17.6436F;
                        Gestures.Globals.heading = 225.7466F;
                    }
                    if (spot == 15)
                    {
                        Gestures.Globals.xpos = -786.8795F;
                        Gestures.Globals.ypos = -1286.716F;
                        Gestures.Globals.zpos = 5.0004F;
                        Gestures.Globals.heading = 251.8915F;
                    }
                    if (spot == 16)
                    {
                        Gestures.Globals.xpos = 649.5881F;
                        Gestures.Globals.ypos = 614.3582F;
                        Gestures.Globals.zpos = 128.9111F;
                        Gestures.Globals.heading = 335.5367F;
                    }
                    if (spot == 17)
                    {
                        Gestures.Globals.xpos = -394.7628F;
                        Gestures.Globals.ypos = 1180.2505F;
                        Gestures.Globals.zpos = 325.4862F;
                        Gestures.Globals.heading = 71.3593F;
                    }
                    if (spot == 18)
                    {
                        Gestures.Globals.xpos = 1375.8246F;
                        Gestures.Globals.ypos = -740.6755F;
                        Gestures.Globals.zpos = 67.132F;
                        Gestures.Globals.heading = 76.1656F;
                    }
                    if (spot == 19)
                    {
                        Gestures.Globals.xpos = 94.5546F;
                        Gestures.Globals.ypos = -1932.215F;
                        Gestures.Globals.zpos = 20.7011F;
                        Gestures.Globals.heading = 46.3328F;
                    }
                    // The escort spawns at a fixed offset from the chosen spot. For spot 1 it
                    // lands at x = 1046.9235 − 3.7 = 1043.2235 and y = −2948.19 − 6.7 = −2954.89,
                    // at the same z.
                    float convoyx = Gestures.Globals.xpos - 3.7f;
                    float convoyy = Gestures.Globals.ypos - 6.7f;
                    // The model is requested and then polled every 50 ms until it is loaded,
                    // because creating a vehicle from an unloaded model can fail.
                    new GTA.Model(VehicleHash.Mule3).Request();
                    while (!new GTA.Model(VehicleHash.Mule3).IsLoaded) Wait(50);
                    // The Mule is created without the stored heading, which only the escort
                    // receives. It is then given two seconds before its color is set.
                    Van = GTA.World.CreateVehicle(VehicleHash.Mule3, new GTA.Math.Vector3(Gestures.Globals.xpos, Gestures.Globals.ypos, Gestures.Globals.zpos));
                    Wait(2000);
                    Van.PrimaryColor = (GTA.VehicleColor)131;
                    new GTA.Model(VehicleHash.Insurgent).Request();
                    while (!new GTA.Model(VehicleHash.Insurgent).IsLoaded) Wait(50);
                    // The hash of the HATES_PLAYER relationship group is computed once and later
                    // assigned to g1, g2, g5, g6 and g7. g3 and g4 are not put in that group here.
                    int enemyhash = Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");
                    // veh and Convoy refer to the same escort vehicle. Later cleanup uses Convoy's
                    // position to find nearby peds and vehicles.
                    GTA.Vehicle veh = Convoy = GTA.World.CreateVehicle(VehicleHash.Insurgent, new GTA.Math.Vector3(convoyx, convoyy, Gestures.Globals.zpos), Gestures.Globals.heading);
                    // g3 drives the escort and g4 rides as its front passenger. Both are spawned
                    // at the escort's position, seated directly, and given health 150 and a heavy
                    // pistol.
                    g3 = GTA.World.CreatePed(new GTA.Model(1330042375), new GTA.Math.Vector3(convoyx, convoyy, Gestures.Globals.zpos));
                    g3.Heading = 312.3239F;
                    g3.Health = 150;
                    g3.SetIntoVehicle(veh, VehicleSeat.Driver);
                    g3.Weapons.Give(WeaponHash.HeavyPistol, 9999, true, true);
                    g4 = GTA.World.CreatePed(new GTA.Model(850468060), new GTA.Math.Vector3(convoyx, convoyy, Gestures.Globals.zpos));
                    g4.Heading = 312.3239F;
                    g4.Health = 150;
                    g4.SetIntoVehicle(veh, VehicleSeat.Passenger);
                    g4.Weapons.Give(WeaponHash.HeavyPistol, 9999, true, true);
                    Function.Call(Hash.SET_DRIVER_ABILITY, g3, 100f);

                    // g1 is spawned at the Mule, seated as its driver with health 100, and set to
                    // wander the roads at speed 20 using driving style flags 447.
                    g1 = GTA.World.CreatePed(new GTA.Model(-44746786), Van.Position);
                    g1.Heading = 312.3239F;
                    g1.Health = 100;
                    g1.SetIntoVehicle(Van, VehicleSeat.Driver);
                    Function.Call(Hash.SET_DRIVER_ABILITY, g1, 100f);
                    Function.Call(Hash.TASK_VEHICLE_DRIVE_WANDER, g1, Van, 20f, 447);

                    // The yellow route blip on the Mule is what stage 1 removes once the player is
                    // inside.
                    Van.AddBlip();
                    Van.CurrentBlip.Sprite = (BlipSprite)130;
                    Van.CurrentBlip.Color = BlipColor.Yellow;
                    Van.CurrentBlip.ShowRoute = true;

                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g1, enemyhash);
                    // g2, g5, g6 and g7 share a spawn point 10 m east and 5 m north of the spot
                    // and are then seated at once. Each gets health 250 and an assault rifle; g2
                    // rides in the Mule and the other three ride in the escort.
                    g2 = GTA.World.CreatePed(new GTA.Model(1330042375), new GTA.Math.Vector3(Gestures.Globals.xpos + 10, Gestures.Globals.ypos + 5, Gestures.Globals.zpos));
                    g2.Health = 250;
                    g2.Weapons.Give(WeaponHash.AssaultrifleMk2, 9999, true, true);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g2, enemyhash);
                    g2.SetIntoVehicle(Van, VehicleSeat.Passenger);

                    g5 = GTA.World.CreatePed(new GTA.Model(1330042375), new GTA.Math.Vector3(Gestures.Globals.xpos + 10, Gestures.Globals.ypos + 5, Gestures.Globals.zpos));
                    g5.Health = 250;
                    g5.Weapons.Give(WeaponHash.AssaultrifleMk2, 9999, true, true);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g5, enemyhash);
                    g5.SetIntoVehicle(veh, VehicleSeat.RightRear);

                    g6 = GTA.World.CreatePed(new GTA.Model(1330042375), new GTA.Math.Vector3(Gestures.Globals.xpos + 10, Gestures.Globals.ypos + 5, Gestures.Globals.zpos));
                    g6.Health = 250;
                    g6.Weapons.Give(WeaponHash.AssaultrifleMk2, 9999, true, true);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g6, enemyhash);
                    g6.SetIntoVehicle(veh, VehicleSeat.LeftRear);

                    g7 = GTA.World.CreatePed(new GTA.Model(1330042375), new GTA.Math.Vector3(Gestures.Globals.xpos + 10, Gestures.Globals.ypos + 5, Gestures.Globals.zpos));
                    g7.Health = 250;
                    g7.Weapons.Give(WeaponHash.AssaultrifleMk2, 9999, true, true);
                    Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g7, enemyhash);
                    g7.SetIntoVehicle(veh, VehicleSeat.Any);

                    // The escort driver g3 is tasked to follow the Mule's driver g1 at speed 20
                    // with the same driving style flags, so the escort trails the Mule while it
                    // wanders.
                    Function.Call(Hash.TASK_VEHICLE_FOLLOW, g3, veh, g1, 20f, 447, 10);
                    // Stage 0 is left at once, so the spawn code runs exactly once per mission
                    // run.
                    progress = 1;
                }
                if (progress == 1)
                {
                    // CurrentVehicle is compared by reference to the Mule. The subtitle is
                    // re-issued every pass until the player is in that exact vehicle.
                    if (GTA.Game.Player.Character.CurrentVehicle != Van)
                    {
                        GTA.UI.ShowSubtitle("Steal the ~b~Mule.", 5000);
                    }
                    // Boarding the Mule removes its blip and moves the mission to stage 2.
                    if (GTA.Game.Player.Character.CurrentVehicle == Van)
                    {
                        if (Van != null) { if (Van.CurrentBlip.Exists()) { Van.CurrentBlip.Remove(); } }
                        progress = 2;
                    }
                }
                // Stage 2 is also where stages 3 and 4 fall back whenever the player gains a
                // wanted level.
                if (progress == 2)
                {
                    if (GTA.Game.Player.WantedLevel >= 1)
                    {
                        GTA.UI.ShowSubtitle("Lose the Cops.", 5000);
                    }
                    // A new drop-off blip is created each time stage 2 is cleared, because stages
                    // 3 and 4 remove the old one when they fall back here.
                    if (GTA.Game.Player.WantedLevel < 1)
                    {
                        // These coordinates match the arrival point tested in stage 4.
                        tblip = GTA.World.CreateBlip(new GTA.Math.Vector3(3296.0f, 5147.0f, 18.0f));
                        tblip.Color = BlipColor.Yellow;
                        tblip.Name = "Trevor's Meth Lab";
                        tblip.ShowRoute = true;
                        progress = 3;
                    }
                }
                // Stages 3 and 4 share the same in-vehicle and out-of-vehicle handling. Stage 3
                // also hands over to stage 4 on the first pass in which the player is in the Mule.
                if (progress == 3)
                {
                    // A wanted level removes the drop-off blip and drops back to stage 2. The
                    // vehicle checks below still run in this same pass.
                    if (GTA.Game.Player.WantedLevel >= 1)
                    {
                        if (tblip != null)
                        {
                            if (tblip.Exists())
                            {
                                tblip.Remove();
                            }
                        }
                        progress = 2;
                    }
                    // Leaving the Mule re-adds a blue route blip to it, but only if none exists,
                    // so the blip is not rebuilt every pass. The route to the drop-off is hidden
                    // while the player is on foot.
                    if (GTA.Game.Player.Character.CurrentVehicle != Van)
                    {
                        GTA.UI.ShowSubtitle("Get back in the ~b~Mule.", 5000);
                        if (Van != null) { if (!Van.CurrentBlip.Exists()) { Van.AddBlip(); Van.CurrentBlip.Sprite = (BlipSprite)130; Van.CurrentBlip.Color = BlipColor.Blue; Van.CurrentBlip.ShowRoute = true; } }
                        if (tblip != null) { if (tblip.Exists()) { tblip.ShowRoute = false; } }
                    }
                    // Getting back in removes the Mule's blip and restores the route to the
                    // drop-off.
                    if (GTA.Game.Player.Character.CurrentVehicle == Van)
                    {
                        GTA.UI.ShowSubtitle("Deliver the ~b~Mule ~w~to the ~y~drop off.", 5000);
                        if (Van != null) { if (Van.CurrentBlip.Exists()) { Van.CurrentBlip.Remove(); } }
                        tblip.ShowRoute = true;
                        progress = 4;
                    }
                }
                // In stage 4 the same wanted-level fallback applies. The arrival test at the end
                // of the block still runs in the same pass.
                if (progress == 4)
                {
                    if (GTA.Game.Player.WantedLevel >= 1)
                    {
                        if (tblip != null)
                        {
                            if (tblip.Exists())
                            {
                                tblip.Remove();
                            }
                        }
                        progress = 2;
                    }
                    // Leaving and re-entering the Mule toggles the blips as in stage 3, without
                    // changing the stage.
                    if (GTA.Game.Player.Character.CurrentVehicle != Van)
                    {
                        GTA.UI.ShowSubtitle("Get back in the ~b~Mule.", 5000);
                        if (Van != null) { if (!Van.CurrentBlip.Exists()) { Van.AddBlip(); Van.CurrentBlip.Sprite = (BlipSprite)130; Van.CurrentBlip.Color = BlipColor.Blue; Van.CurrentBlip.ShowRoute = true; } }
                        if (tblip != null) { if (tblip.Exists()) { tblip.ShowRoute = false; } }
                    }
                    if (GTA.Game.Player.Character.CurrentVehicle == Van)
                    {
                        GTA.UI.ShowSubtitle("Deliver the ~b~Mule ~w~to the ~y~drop off.", 5000);
                        if (Van != null) { if (Van.CurrentBlip.Exists()) { Van.CurrentBlip.Remove(); } }
                        tblip.ShowRoute = true;
                    }
                    // Arrival is measured from the player character's position, not the Mule's.
                    // Being within 10 m of the drop-off point ends the drive even if the player is
                    // on foot.
                    var vButtonLocation = new Vector3(3296.0f, 5147.0f, 18.0f);
                    var vButtonWasPushed = GTA.Game.Player.Character.Position.DistanceTo(vButtonLocation) < 10;
                    if (vButtonWasPushed)
                    {
                        // The Mule's speed is set to 0 before the stage changes to 5.
                        Van.Speed = 0;
                        progress = 5;
                    }
                }
                // Stage 5 runs once and always ends with a return.
                if (progress == 5)
                {
                    // The loop flags are cleared and both counters are reset before the cutscene.
                    // The method still finishes the rest of this block before returning.
                    black = false;
                    black2 = false;
                    black3 = false;
                    Gestures.Globals.progress = 0;
                    progress = 0;
                    // The music is stopped with the same prepare, wait, trigger and cancel
                    // sequence used on the failure paths.
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    Wait(500);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "RE6_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");

                    if (tblip != null)
                    {
                        if (tblip.Exists())
                        {
                            tblip.Remove();
                        }
                    }
                    Wait(50);
                    // The screen fades out over one second, and the script waits that long so the
                    // cleanup and spawning below happen behind a black screen.
                    GTA.Game.FadeScreenOut(1000);
                    Script.Wait(1000);

                    // Vehicles within 20 m of the Mule's position are deleted.
                    var vehs = GTA.World.GetNearbyVehicles(Van.Position, 20);
                    foreach (GTA.Vehicle vv in vehs) { vv.Delete(); }

                    // Both the player's current model and the helper model are requested with a
                    // 10-second limit each. The loops then block until both report loaded before
                    // any helper ped is created.
                    var oldpedModel = GTA.Game.Player.Character.Model;
                    oldpedModel.Request(10000);

                    var newpedModel = new Model(-1404353274);
                    newpedModel.Request(10000);
                    while (!oldpedModel.IsLoaded) { Script.Wait(50); }
                    while (!newpedModel.IsLoaded) { Script.Wait(50); }

                    // The player's outfit is saved before the cutscene and applied again with
                    // setOutit after it starts.
                    saveOutfit(GTA.Game.Player.Character);
                    // The three helper peds are spawned at the player's position with collision
                    // turned off, so they do not push each other or the player before the cutscene
                    // places them.
                    cutscene1 = World.CreatePed(newpedModel, GTA.Game.Player.Character.Position);
                    cutscene2 = World.CreatePed(newpedModel, GTA.Game.Player.Character.Position);
                    cutscene3 = World.CreatePed(newpedModel, GTA.Game.Player.Character.Position);
                    Function.Call(Hash.SET_ENTITY_COLLISION, cutscene1, 0, false);
                    Function.Call(Hash.SET_ENTITY_COLLISION, cutscene2, 0, false);
                    Function.Call(Hash.SET_ENTITY_COLLISION, cutscene3, 0, false);

                    // The cutscene is requested, then given 1.5 seconds before entities are bound
                    // to it.
                    Function.Call(Hash.REQUEST_CUTSCENE, "mph_nar_fin_ext");
                    GTA.Script.Wait(1500);
                    // The three helpers are registered under the MP_2 to MP_4 handles and the
                    // player under MP_1. All four are registered with the player's model.
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene1, "MP_2", 0, GTA.Game.Player.Character.Model, 64);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene2, "MP_3", 0, GTA.Game.Player.Character.Model, 64);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene3, "MP_4", 0, GTA.Game.Player.Character.Model, 64);
                    Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, GTA.Game.Player.Character, "MP_1", 0, GTA.Game.Player.Character.Model, 64);
                    GTA.Script.Wait(250);
                    // START_CUTSCENE is called 250 ms after registration.
                    Function.Call(Hash.START_CUTSCENE, 8);
                    GTA.Script.Wait(100);
                    // The saved outfit is applied twice, 100 ms after the cutscene starts, and
                    // only then does the screen fade back in.
                    setOutit(GTA.Game.Player.Character);
                    setOutit(GTA.Game.Player.Character);
                    GTA.Game.FadeScreenIn(1000);
                    // The script blocks, polling every 50 ms, until the cutscene reports it has
                    // stopped playing. Only then are the helper peds deleted.
                    while (Function.Call<bool>(Hash.IS_CUTSCENE_PLAYING, 8))
                    {
                        Script.Wait(50);
                    }
                    cutscene1.Delete();
                    cutscene2.Delete();
                    cutscene3.Delete();
                    Wait(1000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                    BigMessageThread.MessageInstance.ShowColoredShard("HEIST PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                    Script.Wait(3000);
                    // Random.Next excludes the upper bound, so the payout is between $5,000 and
                    // $9,999. It is shown in a notification and then added to the player's money.
                    int reward = new Random().Next(5000, 10000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                    GTA.UI.Notify("~w~Trevor deposited ~g~$" + reward.ToString() + " ~w~in to your account.");
                    GTA.Game.Player.Money = GTA.Game.Player.Money + reward;

                    // The final cleanup deletes every ped and vehicle within 80 m of the escort's
                    // position.
                    GTA.Ped[] nearbyPeds = GTA.World.GetNearbyPeds(Convoy.Position, 80);
                    foreach (GTA.Ped ped in nearbyPeds)
                    {
                        ped.Delete();
                    }
                    var vehiclesNearConvoy = GTA.World.GetNearbyVehicles(Convoy.Position, 80);
                    foreach (GTA.Vehicle vehicle in vehiclesNearConvoy) { vehicle.Delete(); }
                    // This return, after the success cleanup, is the only normal way out of the
                    // loop.
                    return;
                }
            }
        }
    }
}
