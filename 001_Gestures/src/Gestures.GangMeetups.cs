/*
 * Runs one "Gang Meetups" job from start to finish on the calling script thread, blocking with
 * Wait between steps. It picks one of a fixed table of spawn points into the shared x, y, z and h,
 * spawns three vehicles and nine armed peds in one relationship group around that point, marks
 * them with red blips, and may drop a cash pickup. A polling loop driven by the shared flag black
 * then removes blips as peds die. The loop ends on player death, which resets Globals.progress,
 * clears black, black2 and black3 and deletes the scene. It also ends when every ped is dead with
 * Globals.progress at 1, which pays 7500 and deletes the scene once the player is more than 130
 * units from ped2.
 */
using GTA;
using GTA.Math;
using GTA.Native;
using NativeUI;
using System;
using System.Drawing;
using System.Collections.Generic;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Does not return until the job ends, since every step uses Wait and the loops exit only
        /// through break or black becoming false.
        /// </summary>
        public void GangMeetups()
        {
            Wait(1000);

            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
            BigMessageThread.MessageInstance.ShowSimpleShard("Gang Meetups", "Take out the gang members.", 5000);

            Wait(1000);

            // These numbered native calls take "MM2_START_STA"; each exit path below calls the
            // same hashes again with "MM2_STOP", so a change here has matching calls to update
            // there.
            Function.Call((Hash)0x1E5185B72EF5158A, "MM2_START_STA");
            Wait(1000);
            Function.Call((Hash)0x706D57B0F50DA710, "MM2_START_STA");
            // Hash of the relationship group name "HATES_PLAYER"; every spawned ped is put into
            // this one group.
            int hash = Function.Call<int>(GTA.Native.Hash.GET_HASH_KEY, "HATES_PLAYER");
            Random r = new Random();

            // Random.Next(1, 31) returns 1 through 30, and draws of 24 or 25 are redrawn before
            // the if chain reads i.
            int i = r.Next(1, 31); 
            while (i == 24 || i == 25) i = r.Next(1, 31);
            // Each branch sets the shared x, y, z (position) and h (heading) that every later
            // spawn offset is added to; exactly one branch runs for any value i can hold here.
            if (i == 1) { x = 693.9096f; y = -1524.931f; z = 9.687f; h = 176.9972f; }
            if (i == 2) { x = 519.114f; y = -2165.857f; z = 5.9867f; h = 169.6266f; };
            if (i == 3) { x = -1686.868f; y = -935.0292f; z = 7.6874f; h = 356.9374f; };
            if (i == 4) { x = 955.2273f; y = -3156.437f; z = 5.9008f; h = 163.2438f; };
            if (i == 5) { x = 662.2791f; y = 632.1164f; z = 128.9111f; h = 149.8303f; };
            if (i == 6) { x = 662.2791f; y = 632.1164f; z = 128.9111f; h = 149.8303f; };
            if (i == 7) { x = 2776.8914f; y = -712.8091f; z = 5.8888f; h = 83.0597f; };
            if (i == 8) { x = -1174.422f; y = -1773.521f; z = 3.8471f; h = 304.851f; };
            if (i == 9) { x = 6.2483f; y = -1093.53f; z = 38.0505f; h = 345.3266f; };
            if (i == 10) { x = -719.5361f; y = -738.0063f; z = 35.8104f; h = 264.0051f; };
            if (i == 11) { x = 128.8706f; y = -418.4169f; z = 41.0605f; h = 31.0646f; };
            if (i == 12) { x = -1647.502f; y = -201.6076f; z = 55.045f; h = 152.5647f; };
            if (i == 13) { x = -3242.884f; y = 1235.6024f; z = 2.8345f; h = 0.9999f; };
            if (i == 14) { x = -235.6226f; y = -2084.66f; z = 27.6204f; h = 350.5304f; };
            if (i == 15) { x = 2082.407f; y = 4786.9414f; z = 41.0605f; h = 115.9731f; };
            if (i == 16) { x = 1493.5981f; y = -2378.24f; z = 72.6743f; h = 358.162f; };
            if (i == 17) { x = 966.9182f; y = -2632.73f; z = 5.1531f; h = 278.0575f; };
            if (i == 18) { x = 407.1379f; y = -641.8916f; z = 28.3983f; h = 258.2605f; };
            if (i == 19) { x = -822.3895f; y = -1300.656f; z = 4.9007f; h = 250.8786f; };
            if (i == 20) { x = -1892.812f; y = 2017.0544f; z = 140.8313f; h = 37.6944f; };
            if (i == 21) { x = -394.7628f; y = 1180.2505f; z = 325.4862f; h = 71.3593f; };
            if (i == 22) { x = 618.952f; y = 612.2653f; z = 128.8094f; h = 328.1931f; };
            if (i == 23) { x = 1375.8246f; y = -740.6755f; z = 67.132f; h = 76.1656f; };
            if (i == 24) { x = -940.1211f; y = -26500.504f; z = 38.9272f; h = 158.889f; };
            if (i == 25) { x = -940.1211f; y = -26500.504f; z = 38.9272f; h = 158.889f; };
            if (i == 26) { x = 1677.929f; y = -1580.366f; z = 112.5488f; h = 52.596f; };
            if (i == 27) { x = 2547.33f; y = -377.7234f; z = 92.9928f; h = 181.5403f; };
            if (i == 28) { x = -1910.82f; y = 2051.3867f; z = 140.7377f; h = 181.4735f; };
            if (i == 29) { x = -1146.289f; y = -2190.907f; z = 13.1959f; h = 252.2855f; };
            if (i == 30) { x = 1375.3744f; y = 4374.666f; z = 44.224f; h = 110.6317f; };
            if (i == 31) { x = 1375.3744f; y = 4374.666f; z = 44.224f; h = 110.6317f; };

            // Vehicles and peds are placed by adding fixed offsets to x and y, and to h for
            // headings, in world axes without rotating by h, so the layout keeps the same compass
            // orientation at every location.
            var veh1 = World.CreateVehicle(new Model("Baller5"), new Vector3(x, y, z), h);
            // Polls every 100 ms until the game reports the vehicle exists, so later calls such as
            // SetIntoVehicle get a live handle; if it never appears this loop does not end.
            while (!veh1.Exists()) { Wait(100); }

            // For location 1 this puts veh2 at (686.4012, -1542.318, 9.687) facing 211.1341, since
            // 693.9096 - 7.5084, -1524.931 - 17.387 and 176.9972 + 34.1369.
            var veh2 = World.CreateVehicle(new Model("Baller5"), new Vector3(x - 7.5084f, y - 17.387f, z), h + 34.1369f);
            while (!veh2.Exists()) { Wait(100); }

            var veh3 = World.CreateVehicle(new Model("Baller5"), new Vector3(x - 0.7299f, y - 11.232f, z), h - 161.4181f);
            while (!veh3.Exists()) { Wait(100); }

            // Every gang member gets the same setup: a heading from h plus an offset, 200 health,
            // a compact rifle with 9999 rounds, and the shared relationship group. ped2 also
            // carries the main blip and is the center point for every cleanup sweep.
            Ped ped2 = World.CreatePed(new Model("g_m_y_salvaboss_01"), new Vector3(x + 1.2341f, y - 1.687f, z));
            while (!ped2.Exists()) Wait(100);
            ped2.Heading = h + 7.0211f;
            ped2.Health = 200;
            ped2.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, ped2, hash);

            Ped ped3 = World.CreatePed(new Model("g_m_y_salvagoon_02"), new Vector3(x - 6.7607f, y + 2.096f, z));
            while (!ped3.Exists()) Wait(100);
            ped3.Heading = h + 34.1485f;
            ped3.Health = 200;
            ped3.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, ped3, hash);

            Ped ped4 = World.CreatePed(new Model("g_m_y_salvagoon_01"), new Vector3(x - 3.12f, y - 3.345f, z));
            while (!ped4.Exists()) Wait(100);
            ped4.Heading = h + 21.8749f;
            ped4.Health = 200;
            ped4.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, ped4, hash);

            Ped ped5 = World.CreatePed(new Model("g_m_y_salvagoon_03"), new Vector3(x - 7.6938f, y - 1.455f, z));
            while (!ped5.Exists()) Wait(100);
            ped5.Heading = h - 37.2049f;
            ped5.Health = 200;
            ped5.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, ped5, hash);

            Ped ped6 = World.CreatePed(new Model("g_m_y_salvagoon_03"), new Vector3(x - 2.2124f, y - 10.924f, z));
            while (!ped6.Exists()) Wait(100);
            ped6.Heading = h + 177.1064f;
            ped6.Health = 200;
            ped6.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, ped6, hash);

            Ped ped7 = World.CreatePed(new Model("g_m_y_salvaboss_01"), new Vector3(x - 1.6689f, y - 8.097f, z));
            while (!ped7.Exists()) Wait(100);
            ped7.Heading = h - 172.2193f;
            ped7.Health = 200;
            ped7.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, ped7, hash);

            // ped9, ped10 and ped11 spawn at the same point as ped7 and are then moved into the
            // driver seats of veh1, veh2 and veh3 respectively.
            Ped ped9 = World.CreatePed(new Model("g_m_y_salvaboss_01"), new Vector3(x - 1.6689f, y - 8.097f, z));
            while (!ped9.Exists()) Wait(100);
            ped9.Heading = h - 172.2193f;
            ped9.Health = 200;
            ped9.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, ped9, hash);
            // SetIntoVehicle relies on veh1 already existing, which the wait loop after its
            // creation ensures.
            ped9.SetIntoVehicle(veh1, VehicleSeat.Driver);

            Ped ped10 = World.CreatePed(new Model("g_m_y_salvaboss_01"), new Vector3(x - 1.6689f, y - 8.097f, z));
            while (!ped10.Exists()) Wait(100);
            ped10.Heading = h - 172.2193f;
            ped10.Health = 200;
            ped10.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, ped10, hash);
            ped10.SetIntoVehicle(veh2, VehicleSeat.Driver);

            Ped ped11 = World.CreatePed(new Model("g_m_y_salvaboss_01"), new Vector3(x - 1.6689f, y - 8.097f, z));
            while (!ped11.Exists()) Wait(100);
            ped11.Heading = h - 172.2193f;
            ped11.Health = 200;
            ped11.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, ped11, hash);
            ped11.SetIntoVehicle(veh3, VehicleSeat.Driver);

            // Only ped2's blip gets the name, route and numbered sprite, so the GPS route leads to
            // ped2; the other eight get just a red color.
            ped2.AddBlip();
            ped2.CurrentBlip.Color = BlipColor.Red;
            ped2.CurrentBlip.Name = "Gang Meetup";
            ped2.CurrentBlip.ShowRoute = true;
            ped2.CurrentBlip.Sprite = (BlipSprite)310;
            ped2.CurrentBlip.Color = BlipColor.Red;

            Random rand = new Random();
            // Next(1, 3) returns 1 or 2, so the cash case pickup spawns on about half of runs.
            int value = rand.Next(1, 3);
            if (value == 2)
            {
                // The pickup is placed 1.5 units below ped3's position at spawn time with an
                // amount of 10000, separate from the 7500 paid on completion.
                World.CreatePickup(unchecked((PickupType)(-831529621)), new Vector3(ped3.Position.X, ped3.Position.Y, ped3.Position.Z - 1.5f), new Model("prop_cash_case_02"), 10000);
            }

            ped3.AddBlip();
            ped3.CurrentBlip.Color = BlipColor.Red;
            ped4.AddBlip();
            ped4.CurrentBlip.Color = BlipColor.Red;
            ped5.AddBlip();
            ped5.CurrentBlip.Color = BlipColor.Red;
            ped6.AddBlip();
            ped6.CurrentBlip.Color = BlipColor.Red;
            ped7.AddBlip();
            ped7.CurrentBlip.Color = BlipColor.Red;
            ped9.AddBlip();
            ped9.CurrentBlip.Color = BlipColor.Red;
            ped10.AddBlip();
            ped10.CurrentBlip.Color = BlipColor.Red;
            ped11.AddBlip();
            ped11.CurrentBlip.Color = BlipColor.Red;

            Wait(2000);
            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
            UI.Notify("~b~Job: ~w~There's a gang meetup taking place. Take them out.", false);

            // black is the shared run flag: this loop and the completion loop below keep running
            // only while it is true, and both the failure path and the completion path set it
            // false.
            black = true;
            while (black == true)
            {
                // TickWhile is called once per pass, before any of the checks.
                TickWhile();
                // Blips are removed as soon as a ped is found dead, so the map shows only members
                // still alive.
                if (ped2.IsDead)
                {
                    ped2.CurrentBlip.Remove();
                }
                if (ped3.IsDead)
                {
                    ped3.CurrentBlip.Remove();
                }
                if (ped4.IsDead)
                {
                    ped4.CurrentBlip.Remove();
                }
                if (ped5.IsDead)
                {
                    ped5.CurrentBlip.Remove();
                }
                if (ped6.IsDead)
                {
                    ped6.CurrentBlip.Remove();
                }
                if (ped7.IsDead)
                {
                    ped7.CurrentBlip.Remove();
                }
                if (ped9.IsDead)
                {
                    ped9.CurrentBlip.Remove();
                }
                if (ped10.IsDead)
                {
                    ped10.CurrentBlip.Remove();
                }
                if (ped11.IsDead)
                {
                    ped11.CurrentBlip.Remove();
                }
                // On player death the job fails: the numbered calls get "MM2_STOP",
                // Globals.progress goes to 0, peds near ped2 are killed and deleted, nearby
                // vehicles are deleted, and black, black2 and black3 are cleared before break
                // leaves the loop.
                if (Game.Player.IsDead)
                {
                    Function.Call((Hash)0x1E5185B72EF5158A, "MM2_STOP");
                    Wait(500);
                    Function.Call((Hash)0x706D57B0F50DA710, "MM2_STOP");
                    Function.Call((Hash)0x5B17A90291133DA5, "MM2_START_STA");
                    Function.Call((Hash)0x5B17A90291133DA5, "MM2_STOP");
                    Globals.progress = 0;
                    // A zero offset from ped2 gives its world position, so the 40-unit sweep is
                    // centered on ped2 wherever it has moved; any ped or vehicle in that radius is
                    // removed, not only those this method spawned.
                    Vector3 pos = Function.Call<Vector3>(GTA.Native.Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, ped2, 0, 0, 0); Ped[] npc = World.GetNearbyPeds(pos, 40f); for (int i1 = 0; i1 < npc.Length; i1++) { npc[i1].Kill(); npc[i1].Delete(); }; foreach (Vehicle v in World.GetNearbyVehicles(pos, 40f)) { v.Delete(); }
                    black = false;
                    black2 = false;
                    black3 = false;
                    break;
                }
                // The 5 ms wait yields to the game on each pass so the loop does not hold the
                // script.
                Wait(5);

                // Uses non-short-circuit | so every IsDead is read, and the block runs while at
                // least one member is alive; the subtitle is reissued with a 5000 ms duration on
                // each pass.
                if (!ped2.IsDead | !ped3.IsDead | !ped4.IsDead | !ped5.IsDead | !ped6.IsDead | !ped7.IsDead | !ped9.IsDead | !ped10.IsDead | !ped11.IsDead)
                {
                    UI.ShowSubtitle("Take out the ~r~gang members.", 5000);
                    if (Game.Player.IsDead)
                    {
                        Function.Call((Hash)0x1E5185B72EF5158A, "MM2_STOP");
                        Wait(500);
                        Function.Call((Hash)0x706D57B0F50DA710, "MM2_STOP");
                        Function.Call((Hash)0x5B17A90291133DA5, "MM2_START_STA");
                        Function.Call((Hash)0x5B17A90291133DA5, "MM2_STOP");
                        Globals.progress = 0;
                        Vector3 pos = Function.Call<Vector3>(GTA.Native.Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, ped2, 0, 0, 0); Ped[] npc = World.GetNearbyPeds(pos, 40f); for (int i1 = 0; i1 < npc.Length; i1++) { npc[i1].Kill(); npc[i1].Delete(); }; foreach (Vehicle v in World.GetNearbyVehicles(pos, 40f)) { v.Delete(); }
                        black = false;
                        black2 = false;
                        black3 = false;
                        break;
                    }

                }

                // Completion needs Globals.progress equal to 1 as well as all nine peds dead; with
                // any other progress value the loop keeps polling even after every member is down.
                if ((Globals.progress == 1) && (ped2.IsDead) && (ped3.IsDead) && (ped4.IsDead) && (ped5.IsDead) && (ped6.IsDead) && (ped7.IsDead) && (ped9.IsDead) && (ped10.IsDead) && (ped11.IsDead))
                {
                    // Exists guards each removal because the per-pass checks above may already
                    // have removed that blip.
                    if (ped2.CurrentBlip.Exists())
                        ped2.CurrentBlip.Remove();
                    if (ped3.CurrentBlip.Exists())
                        ped3.CurrentBlip.Remove();
                    if (ped4.CurrentBlip.Exists())
                        ped4.CurrentBlip.Remove();
                    if (ped5.CurrentBlip.Exists())
                        ped5.CurrentBlip.Remove();
                    if (ped6.CurrentBlip.Exists())
                        ped6.CurrentBlip.Remove();
                    if (ped7.CurrentBlip.Exists())
                        ped7.CurrentBlip.Remove();
                    if (ped9.CurrentBlip.Exists())
                        ped9.CurrentBlip.Remove();
                    if (ped10.CurrentBlip.Exists())
                        ped10.CurrentBlip.Remove();
                    if (ped11.CurrentBlip.Exists())
                        ped11.CurrentBlip.Remove();

      
                    Function.Call((Hash)0x1E5185B72EF5158A, "MM2_STOP");
                    Wait(500);
                    Function.Call((Hash)0x706D57B0F50DA710, "MM2_STOP");
                    Function.Call((Hash)0x5B17A90291133DA5, "MM2_START_STA");
                    Function.Call((Hash)0x5B17A90291133DA5, "MM2_STOP");

                    // The waits space out the stop calls, the "JOB PASSED" shard and the
                    // notification so they play in turn; 500 + 5000 + 4000 ms means about 9.5
                    // seconds pass before the payout.
                    Wait(5000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                    BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);

                    Wait(4000);
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                    UI.Notify("~b~Job: ~w~Job complete. $7500 has been deposited in to your bank account.", false);
                    // Globals.progress returns to 0 here, as it does on the failure path.
                    Globals.progress = 0;

                    // Adds 7500 to the player's cash directly, the same amount the notification
                    // states.
                    Game.Player.Money = Game.Player.Money + 7500;

                    // Keeps the finished scene in place, polling every 5 ms, until the player is
                    // more than 130 units from ped2's position.
                    while (black == true)
                    {
                        TickWhile();
                        Wait(5);

                        if (Game.Player.Character.Position.DistanceTo(ped2.Position) > 130f)
                        {
                            black = false;

                            // Unlike the failure path, peds in the 40-unit radius are deleted
                            // without Kill. black is already false when break runs, so the outer
                            // loop also ends and the method returns.
                            Vector3 pos = Function.Call<Vector3>(GTA.Native.Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, ped2, 0, 0, 0); Ped[] npc = World.GetNearbyPeds(pos, 40f); for (int i1 = 0; i1 < npc.Length; i1++) { npc[i1].Delete(); }; foreach (Vehicle v in World.GetNearbyVehicles(pos, 40f)) { v.Delete(); }
                            break;
                        }
                    }
                }
            }
        }
    }
}
