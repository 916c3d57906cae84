/*
 * Runs one complete gang-hideout job as a single blocking call. It announces the job, picks a
 * spawn spot at random, places fifteen armed peds around it, and then polls until the player
 * either dies or kills them all. The chosen spot is written into the class members x, y, z and h,
 * which the spawn code and the wander tasks read back. Control stays in the method for the whole
 * job: Wait hands time back to the game between steps, and TickWhile is called on every pass of
 * both polling loops. The shared flag black keeps the loops running, and a win is only checked
 * while Globals.progress is 1. Both endings coded here, player death and a pass, stop the job
 * audio and clear peds and vehicles near gang1.
 */
using System;
using System.Collections.Generic;
using GTA;
using GTA.Math;
using NativeUI;
using NAudio.Wave;
using GTA.Native;
using System.Drawing;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Takes no arguments and returns nothing. Its result shows only through the player's
        /// money, Globals.progress and the black flags. It depends on Script.Wait, so it holds this
        /// script's thread until the job ends.
        /// </summary>
        public void Hideouts()
        {

            // Each Wait(1000) gives the game a second, so the start sound, the five-second shard
            // and the two audio calls happen one after another rather than in the same frame.
            Wait(1000);
            GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
            BigMessageThread.MessageInstance.ShowSimpleShard("Hideouts", "Take out the gang members at their hideout.", 5000);
            Wait(1000);
            GTA.Native.Function.Call((GTA.Native.Hash)2184674316064724362L, "OJDA3_START"); //prepare audio
            Wait(1000);
            // The same event name goes to both natives, the prepare one first and the trigger one
            // a second later. The exit paths below send OJDA_STOP through them in the same order.
            GTA.Native.Function.Call((GTA.Native.Hash)8101227722246563600L, "OJDA3_START");//trigger audio


            // GET_HASH_KEY turns the group name into the hash that SET_PED_RELATIONSHIP_GROUP_HASH
            // takes. Every spawned member is put into this one group, so all fifteen share its
            // relations toward the player.
            int RelationshipGroup = GTA.Native.Function.Call<int>(GTA.Native.Hash.GET_HASH_KEY, "HATES_PLAYER");
            Random rnd = new Random();
            // rn picks one of the hard-coded spots below. Several values repeat a spot, so those
            // spots are drawn more often. For example, 10, 11 and 12 all give the same point, as
            // do 13 to 15, 1 and 2, and 28 and 29.
            int rn = rnd.Next(1, 31);



            // Each block writes the spawn point x, y, z and the base heading h. The blocks are
            // separate ifs, but only one can match because rn holds a single value. A new spot
            // must set all four members, since the code below reads every one of them.
            if (rn == 1)
            {
                x = -931.9804F;
                y = -2644.355F;
                z = 39.3192F;
                h = 142.0527F;


            }
            if (rn == 2)
            {
                x = -931.9804F;
                y = -2644.355F;
                z = 39.3192F;
                h = 142.0527F;
            }

            if (rn == 3)
            {
                x = -447.7459F;
                y = 1104.5924F;
                z = 332.4308F;
                h = 27.0609F;
            }

            if (rn == 4)
            {
                x = -180.2768F;
                y = 887.5577F;
                z = 233.3636F;
                h = 205.6756F;
            }
            if (rn == 5)
            {
                x = -2244.747F;
                y = 262.7253F;
                z = 174.5142F;
                h = 298.1444F;
            }
            if (rn == 6)
            {
                x = -452.03F;
                y = -914.907F;
                z = 47.8836F;
                h = 298.1444F;
            }


            if (rn == 7)
            {
                x = 736.3434F;
                y = 1297.0089F;
                z = 360.1944F;
                h = 298.1444F;
            }

            if (rn == 8)
            {
                x = 1315.1067F;
                y = 4328.2017F;
                z = 38.2018F;
                h = 298.1444F;
            }


            if (rn == 9)
            {
                x = -1887.51F;
                y = 2085.9998F;
                z = 140.9954F;
                h = 298.1444F;
            }

            if (rn == 10)
            {
                x = 1375.3744F;
                y = 4374.666F;
                z = 44.224F;
                h = 110.6317F;
            }
            if (rn == 11)
            {
                x = 1375.3744F;
                y = 4374.666F;
                z = 44.224F;
                h = 110.6317F;
            }
            if (rn == 12)
            {
                x = 1375.3744F;
                y = 4374.666F;
                z = 44.224F;
                h = 110.6317F;
            }

            if (rn == 13)
            {
                x = 91.4024F;
                y = 3735.246F;
                z = 39.6855F;
                h = 91.7969F;
            }


            if (rn == 14)
            {
                x = 91.4024F;
                y = 3735.246F;
                z = 39.6855F;
                h = 91.7969F;
            }
            if (rn == 15)
            {
                x = 91.4024F;
                y = 3735.246F;
                z = 39.6855F;
                h = 91.7969F;
            }
            if (rn == 16)
            {
                x = 2357.62F;
                y = 3129.39F;
                z = 48.2093F;
                h = 0F;
            }

            if (rn == 17)
            {
                x = 2382.7498F;
                y = 3056.8691F;
                z = 48.1627F;
                h = 24.1627F;
            }

            if (rn == 18)
            {
                x = 2339.6252F;
                y = 2535.6606F;
                z = 46.6681F;
                h = 34.9315F;
            }

            if (rn == 19)
            {
                x = -1886.253F;
                y = 2082.299F;
                z = 140.9959F;
                h = 308.7905F;
            }


            if (rn == 20)
            {
                x = -2608.003F;
                y = 1909.9584F;
                z = 163.4563F;
                h = 136.0332F;
            }

            if (rn == 21)
            {
                x = -3034.418F;
                y = 66.5721F;
                z = 11.2494F;
                h = 183.2494F;
            }

            if (rn == 22)
            {
                x = -2219.125F;
                y = 232.9608F;
                z = 174.6019F;
                h = 47.9509F;
            }

            if (rn == 23)
            {
                x = 2944.6877F;
                y = 5322.7285F;
                z = 101.1401F;
                h = 293.8196F;
            }

            if (rn == 24)
            {
                x = 2213.0142F;
                y = 5597.1924F;
                z = 53.9385F;
                h = 151.5623F;
            }


            if (rn == 25)
            {
                x = -1495.069F;
                y = 142.697F;
                z = 55.6527F;
                h = 151.4213F;
            }

            if (rn == 26)
            {
                x = -1808.536F;
                y = 422.9576F;
                z = 128.3076F;
                h = 83.908F;
            }

            if (rn == 27)
            {
                x = 1719.93F;
                y = -1656.189F;
                z = 112.5168F;
                h = 50.9778F;
            }


            if (rn == 28)
            {
                x = 411.1831F;
                y = 2984.5103F;
                z = 40.6357F;
                h = 121.6045F;
            }


            if (rn == 29)
            {
                x = 411.1831F;
                y = 2984.5103F;
                z = 40.6357F;
                h = 121.6045F;
            }

            if (rn == 30)
            {
                x = -61.5441F;
                y = 1913.7292F;
                z = 195.6291F;
                h = 344.7935F;
            }

            if (rn == 31)
            {
                x = 1109.3871F;
                y = -1997.272F;
                z = 30.9414F;
                h = 65.9913F;
            }

            // gang1 spawns exactly on the chosen point. Each later member is shifted by roughly
            // another 0.3 on both x and y, with z unchanged. For rn 3, gang2 lands at (-447.4459,
            // 1104.8924, 332.4308).
            Ped gang1 = World.CreatePed("g_m_y_salvaboss_01", new Vector3(x, y, z));

            while (!gang1.Exists()) { Wait(100); } // Wait for it to exist

            // Heading, health, weapon and group are only set after the loop above has seen the ped
            // exist. The heading is h plus a fixed offset per member; for rn 3, 27.0609 + 7.0211
            // gives 34.082.
            gang1.Heading = h + 7.0211F;
            gang1.Health = 200;
            // Gives the weapon with 9999 rounds and equips it at once, so the member is armed
            // before the player arrives.
            gang1.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);

            // Places the member in the group hashed at the start, which is how it takes on that
            // group's stance toward the player.
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang1, RelationshipGroup);

            Ped gang2 = World.CreatePed("g_m_y_salvagoon_02", new Vector3(x + 0.3F, y + 0.3F, z));

            while (!gang2.Exists()) { Wait(100); } // Wait for it to exist

            gang2.Heading = h + 34.1485F;
            gang2.Health = 200;
            gang2.Weapons.Give(WeaponHash.AssaultShotgun, 9999, true, true);

            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang2, RelationshipGroup);
            // Every later member repeats the same five steps with its own model, offset, heading
            // and weapon. gang6 to gang15 all share the heading h - 172.2193.
            Ped gang3 = World.CreatePed("g_m_y_salvagoon_01", new Vector3(x + 0.6F, y + 0.6F, z));

            while (!gang3.Exists()) { Wait(100); } // Wait for it to exist
            gang3.Heading = h + 21.8749F;
            gang3.Health = 200;
            gang3.Weapons.Give(WeaponHash.CarbineRifleMk2, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang3, RelationshipGroup);
            Ped gang4 = World.CreatePed("g_m_y_salvagoon_03", new Vector3(x + 0.9F, y + 0.9F, z));

            while (!gang4.Exists()) { Wait(100); } // Wait for it to exist
            gang4.Heading = h - 37.2049F;
            gang4.Health = 200;
            gang4.Weapons.Give(WeaponHash.CombatMGMk2, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang4, RelationshipGroup);
            Ped gang5 = World.CreatePed("g_m_y_salvagoon_03", new Vector3(x + 1.2F, y + 1.2F, z));

            while (!gang5.Exists()) { Wait(100); } // Wait for it to exist
            gang5.Heading = h + 177.1064F;
            gang5.Health = 200;
            gang5.Weapons.Give(WeaponHash.CombatPistol, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang5, RelationshipGroup);

            Ped gang6 = World.CreatePed("g_m_y_salvaboss_01", new Vector3(x + 1.5F, y + 1.5F, z));

            while (!gang6.Exists()) { Wait(100); } // Wait for it to exist
            gang6.Heading = h - 172.2193F;
            gang6.Health = 200;
            gang6.Weapons.Give(WeaponHash.HeavyShotgun, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang6, RelationshipGroup);

            Ped gang7 = World.CreatePed("g_m_y_salvaboss_01", new Vector3(x + 1.8F, y + 1.8F, z));

            while (!gang7.Exists()) { Wait(100); } // Wait for it to exist
            gang7.Heading = h - 172.2193F;
            gang7.Health = 200;
            gang7.Weapons.Give(WeaponHash.PistolMk2, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang7, RelationshipGroup);
            Ped gang8 = World.CreatePed("g_m_y_salvaboss_01", new Vector3(x + 2.1F, y + 2.1F, z));

            while (!gang8.Exists()) { Wait(100); } // Wait for it to exist
            gang8.Heading = h - 172.2193F;
            gang8.Health = 200;
            gang8.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang8, RelationshipGroup);
            Ped gang9 = World.CreatePed("g_m_y_salvaboss_01", new Vector3(x + 2.4F, y + 2.4F, z));

            while (!gang9.Exists()) { Wait(100); } // Wait for it to exist
            gang9.Heading = h - 172.2193F;
            gang9.Health = 200;
            gang9.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang9, RelationshipGroup);
            Ped gang10 = World.CreatePed("g_m_y_salvaboss_01", new Vector3(x + 2.7F, y + 2.7F, z));

            while (!gang10.Exists()) { Wait(100); } // Wait for it to exist
            gang10.Heading = h - 172.2193F;
            gang10.Health = 200;
            gang10.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang10, RelationshipGroup);
            Ped gang11 = World.CreatePed("g_m_y_salvaboss_01", new Vector3(x + 3.0F, y + 3.0F, z));

            while (!gang11.Exists()) { Wait(100); } // Wait for it to exist
            gang11.Heading = h - 172.2193F;
            gang11.Health = 200;
            gang11.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang11, RelationshipGroup);

            Ped gang12 = World.CreatePed("g_m_y_salvagoon_02", new Vector3(x + 3.3F, y + 3.3F, z));

            while (!gang12.Exists()) { Wait(100); } // Wait for it to exist
            gang12.Heading = h - 172.2193F;
            gang12.Health = 200;
            gang12.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang12, RelationshipGroup);
            Ped gang13 = World.CreatePed("g_m_y_salvagoon_03", new Vector3(x + 3.6F, y + 3.7F, z));

            while (!gang13.Exists()) { Wait(100); } // Wait for it to exist
            gang13.Heading = h - 172.2193F;
            gang13.Health = 200;
            gang13.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang13, RelationshipGroup);

            Ped gang14 = World.CreatePed("g_m_y_salvaboss_01", new Vector3(x + 3.9F, y + 3.9F, z));

            while (!gang14.Exists()) { Wait(100); } // Wait for it to exist
            gang14.Heading = h - 172.2193F;
            gang14.Health = 200;
            gang14.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang14, RelationshipGroup);
            Ped gang15 = World.CreatePed("g_m_y_salvagoon_02", new Vector3(x + 4.1F, y + 4.1F, z));

            while (!gang15.Exists()) { Wait(100); } // Wait for it to exist
            gang15.Heading = h - 172.2193F;
            gang15.Health = 200;
            gang15.Weapons.Give(WeaponHash.CompactRifle, 9999, true, true);
            GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_RELATIONSHIP_GROUP_HASH, gang15, RelationshipGroup);
            // All fifteen wander around the spawn point rather than their own positions, each
            // within its own radius of 20 to 70. The group therefore spreads out but stays centred
            // on the hideout.
            gang1.Task.WanderAround(new Vector3(x, y, z), 60);
            gang2.Task.WanderAround(new Vector3(x, y, z), 70);
            gang3.Task.WanderAround(new Vector3(x, y, z), 70);
            gang4.Task.WanderAround(new Vector3(x, y, z), 30);
            gang5.Task.WanderAround(new Vector3(x, y, z), 40);
            gang6.Task.WanderAround(new Vector3(x, y, z), 50);
            gang7.Task.WanderAround(new Vector3(x, y, z), 30);
            gang8.Task.WanderAround(new Vector3(x, y, z), 40);
            gang9.Task.WanderAround(new Vector3(x, y, z), 50);
            gang10.Task.WanderAround(new Vector3(x, y, z), 60);
            gang11.Task.WanderAround(new Vector3(x, y, z), 60);
            gang12.Task.WanderAround(new Vector3(x, y, z), 20);
            gang13.Task.WanderAround(new Vector3(x, y, z), 30);
            gang14.Task.WanderAround(new Vector3(x, y, z), 40);
            gang15.Task.WanderAround(new Vector3(x, y, z), 50);

            // Only gang1's blip carries the route, the Deathmatch sprite and the name, so the map
            // route leads to gang1. The other fourteen members get a plain red blip.
            gang1.AddBlip();
            gang1.CurrentBlip.Color = BlipColor.Red;
            gang1.CurrentBlip.ShowRoute = true;
            gang1.CurrentBlip.Sprite = BlipSprite.Deathmatch;
            gang1.CurrentBlip.Color = BlipColor.Red;
            gang1.CurrentBlip.Name = "Gang Hideout";
            gang2.AddBlip();
            gang2.CurrentBlip.Color = BlipColor.Red;

            gang3.AddBlip();
            gang3.CurrentBlip.Color = BlipColor.Red;

            gang4.AddBlip();
            gang4.CurrentBlip.Color = BlipColor.Red;

            gang5.AddBlip();
            gang5.CurrentBlip.Color = BlipColor.Red;

            gang6.AddBlip();
            gang6.CurrentBlip.Color = BlipColor.Red;

            gang7.AddBlip();
            gang7.CurrentBlip.Color = BlipColor.Red;
            gang8.AddBlip();
            gang8.CurrentBlip.Color = BlipColor.Red;
            gang9.AddBlip();
            gang9.CurrentBlip.Color = BlipColor.Red;
            gang10.AddBlip();
            gang10.CurrentBlip.Color = BlipColor.Red;
            gang11.AddBlip();
            gang11.CurrentBlip.Color = BlipColor.Red;
            gang12.AddBlip();
            gang12.CurrentBlip.Color = BlipColor.Red;
            gang13.AddBlip();
            gang13.CurrentBlip.Color = BlipColor.Red;
            gang14.AddBlip();
            gang14.CurrentBlip.Color = BlipColor.Red;
            gang15.AddBlip();
            gang15.CurrentBlip.Color = BlipColor.Red;

            // This pause comes after all spawning and blip setup, and before the job notice and
            // the polling loop start.
            Wait(2000);

            GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
            UI.Notify("~b~Job: ~w~Go to the gang hideout and take them out.", false);
            // Both the outer loop and the inner loop test black. The death paths clear it together
            // with black2 and black3, while the pass path clears only black, once the player has
            // moved away.
            black = true;
            while (black)
            {
                // A dead member loses its blip on the first pass that sees it dead. Living members
                // keep their blips until the job ends.
                if (gang1.IsDead)
                {
                    gang1.CurrentBlip.Remove();
                }
                if (gang2.IsDead)
                {
                    gang2.CurrentBlip.Remove();

                }
                if (gang3.IsDead)
                {
                    gang3.CurrentBlip.Remove();
                }
                if (gang4.IsDead)
                {
                    gang4.CurrentBlip.Remove();
                }
                if (gang5.IsDead)
                {
                    gang5.CurrentBlip.Remove();
                }
                if (gang6.IsDead)
                {
                    gang6.CurrentBlip.Remove();
                }
                if (gang7.IsDead)
                {
                    gang7.CurrentBlip.Remove();
                }
                if (gang8.IsDead)
                {
                    gang8.CurrentBlip.Remove();
                }
                if (gang9.IsDead)
                {
                    gang9.CurrentBlip.Remove();
                }
                if (gang10.IsDead)
                {
                    gang10.CurrentBlip.Remove();
                }
                if (gang11.IsDead)
                {
                    gang11.CurrentBlip.Remove();
                }
                if (gang12.IsDead)
                {
                    gang12.CurrentBlip.Remove();
                }
                if (gang13.IsDead)
                {
                    gang13.CurrentBlip.Remove();
                }
                if (gang14.IsDead)
                {
                    gang14.CurrentBlip.Remove();
                }
                if (gang15.IsDead)
                {
                    gang15.CurrentBlip.Remove();
                }

                // This is checked first in each pass. On player death, the audio is stopped,
                // progress is reset, and peds, vehicles and members are cleared before the loop is
                // left.
                if (Game.Player.IsDead)
                {
                    // This stop sequence is shared by all endings. OJDA_STOP goes through the
                    // prepare native, then after 500 ms through the trigger native. A third native
                    // is then called with OJDA3_START and then OJDA_STOP.
                    GTA.Native.Function.Call((GTA.Native.Hash)2184674316064724362L, "OJDA_STOP");
                    Wait(500);
                    GTA.Native.Function.Call((GTA.Native.Hash)8101227722246563600L, "OJDA_STOP");
                    GTA.Native.Function.Call((GTA.Native.Hash)6563900810404773285L, "OJDA3_START");
                    GTA.Native.Function.Call((GTA.Native.Hash)6563900810404773285L, "OJDA_STOP");
                    // With progress at 0, the completion check below cannot pass until progress is
                    // set to 1 again.
                    Globals.progress = 0;

                    //CLEARAREAOFPEDS
                    Vector3 RemoveDispatchVehicles = gang1.GetOffsetInWorldCoords(new Vector3(0, 0, 0));
                    // The cleanup centres on gang1's current position, not on the hideout point. A
                    // 40-unit radius can miss members who wandered up to 70 units away, so the
                    // members are then removed by name; it also catches any other ped or vehicle
                    // inside it.
                    Ped[] RemovePed = World.GetNearbyPeds(RemoveDispatchVehicles, 40f);


                    // Each ped found is killed and then deleted. The array is fixed once
                    // GetNearbyPeds returns, so deleting peds inside the loop does not change its
                    // length.
                    for (int i = 0; i < RemovePed.Length; i++)
                    {
                        RemovePed[i].Kill();
                        RemovePed[i].Delete();
                    }
                    // Vehicles within the same 40 units of gang1's position are deleted as well.
                    // Vehicles get no Kill step, only Delete.
                    Vehicle[] RemoveVehicles = World.GetNearbyVehicles(RemoveDispatchVehicles, 40f);
                    foreach (Vehicle veh in RemoveVehicles)
                    {

                        veh.Delete();

                    }
                    // The members are then deleted by reference. Exists skips any member the sweep
                    // above has already deleted, and each blip is removed before its ped.
                    foreach (Ped member in new Ped[] { gang1, gang2, gang3, gang4, gang5, gang6, gang7, gang8, gang9, gang10, gang11, gang12, gang13, gang14, gang15 })
                    {
                        if (member.Exists())
                        {
                            if (member.CurrentBlip.Exists())
                            {
                                member.CurrentBlip.Remove();
                            }
                            member.Delete();
                        }
                    }
                    // Clearing black stops the outer while, and break leaves it at once, so
                    // TickWhile and the later checks in this pass do not run.
                    black = false;
                    black2 = false;
                    black3 = false;
                    break;
                }
                // TickWhile runs on every pass, and the 5 ms Wait hands control back to the game
                // so the loop does not hold the frame.
                TickWhile();

                Wait(5);
                // The single | evaluates every IsDead and is true while at least one member is
                // alive. The subtitle is therefore refreshed on each pass until the last member
                // falls.
                if (!gang1.IsDead | !gang2.IsDead | !gang3.IsDead | !gang4.IsDead | !gang5.IsDead | !gang6.IsDead | !gang7.IsDead | !gang8.IsDead | !gang9.IsDead | !gang10.IsDead | !gang11.IsDead | !gang12.IsDead | !gang13.IsDead | !gang14.IsDead | !gang15.IsDead)
                {

                    UI.ShowSubtitle("Take out the ~r~gang members.", 5000);
                    // If the player was dead at the top of the loop, the loop has already been
                    // left. This copy only fires when the player died during TickWhile or the 5 ms
                    // wait, and it runs the same stop and cleanup.
                    if (Game.Player.IsDead)
                    {
                        black = false;
                        black2 = false;
                        black3 = false;
                        GTA.Native.Function.Call((GTA.Native.Hash)2184674316064724362L, "OJDA_STOP");
                        Wait(500);

                        GTA.Native.Function.Call((GTA.Native.Hash)8101227722246563600L, "OJDA_STOP");
                        GTA.Native.Function.Call((GTA.Native.Hash)6563900810404773285L, "OJDA3_START");
                        GTA.Native.Function.Call((GTA.Native.Hash)6563900810404773285L, "OJDA_STOP");
                        Globals.progress = 0;

                        //CLEARAREAOFPEDS
                        Vector3 RemoveDispatchVehicles = gang1.GetOffsetInWorldCoords(new Vector3(0, 0, 0));
                        Ped[] RemovePed = World.GetNearbyPeds(RemoveDispatchVehicles, 40f);


                        for (int i = 0; i < RemovePed.Length; i++)
                        {
                            RemovePed[i].Kill();
                            RemovePed[i].Delete();
                        }
                        Vehicle[] RemoveVehicles = World.GetNearbyVehicles(RemoveDispatchVehicles, 40f);
                        foreach (Vehicle veh in RemoveVehicles)
                        {

                            veh.Delete();

                        }
                        foreach (Ped member in new Ped[] { gang1, gang2, gang3, gang4, gang5, gang6, gang7, gang8, gang9, gang10, gang11, gang12, gang13, gang14, gang15 })
                        {
                            if (member.Exists())
                            {
                                if (member.CurrentBlip.Exists())
                                {
                                    member.CurrentBlip.Remove();
                                }
                                member.Delete();
                            }
                        }
                        // break leaves the outer loop directly, after black and the other two
                        // flags have already been cleared.
                        break;
                    }

                }

                // A win is only checked while Globals.progress is 1. This method never sets it to
                // 1, and each ending coded here sets it back to 0.
                if (Globals.progress == 1)
                {
                    // The non-short-circuit & checks all fifteen members and is true only when
                    // every one of them is dead.
                    if (gang1.IsDead & gang2.IsDead & gang3.IsDead & gang4.IsDead & gang5.IsDead & gang6.IsDead & gang7.IsDead & gang8.IsDead & gang9.IsDead & gang10.IsDead & gang11.IsDead & gang12.IsDead & gang13.IsDead & gang14.IsDead & gang15.IsDead)
                    {

                        // This is the same stop sequence as on player death, run as soon as the
                        // last member falls.
                        GTA.Native.Function.Call((GTA.Native.Hash)2184674316064724362L, "OJDA_STOP");
                        Wait(500);
                        GTA.Native.Function.Call((GTA.Native.Hash)8101227722246563600L, "OJDA_STOP");
                        GTA.Native.Function.Call((GTA.Native.Hash)6563900810404773285L, "OJDA3_START");
                        GTA.Native.Function.Call((GTA.Native.Hash)6563900810404773285L, "OJDA_STOP");

                        // gang1 to gang9 have their blip removed only if it still exists. gang10
                        // to gang15 are tested with IsDead instead, which is true for all of them
                        // here because of the check above.
                        if (gang1.CurrentBlip.Exists())
                        {
                            gang1.CurrentBlip.Remove();
                        }
                        if (gang2.CurrentBlip.Exists())
                        {
                            gang2.CurrentBlip.Remove();
                        }
                        if (gang3.CurrentBlip.Exists())
                        {
                            gang3.CurrentBlip.Remove();
                        }
                        if (gang4.CurrentBlip.Exists())
                        {
                            gang4.CurrentBlip.Remove();
                        }
                        if (gang5.CurrentBlip.Exists())
                        {
                            gang5.CurrentBlip.Remove();
                        }
                        if (gang6.CurrentBlip.Exists())
                        {
                            gang6.CurrentBlip.Remove();
                        }
                        if (gang7.CurrentBlip.Exists())
                        {
                            gang7.CurrentBlip.Remove();
                        }
                        if (gang8.CurrentBlip.Exists())
                        {
                            gang8.CurrentBlip.Remove();
                        }
                        if (gang9.CurrentBlip.Exists())
                        {
                            gang9.CurrentBlip.Remove();
                        }
                        if (gang10.IsDead)
                        {
                            gang10.CurrentBlip.Remove();
                        }
                        if (gang11.IsDead)
                        {
                            gang11.CurrentBlip.Remove();
                        }
                        if (gang12.IsDead)
                        {
                            gang12.CurrentBlip.Remove();
                        }
                        if (gang13.IsDead)
                        {
                            gang13.CurrentBlip.Remove();
                        }
                        if (gang14.IsDead)
                        {
                            gang14.CurrentBlip.Remove();
                        }
                        if (gang15.IsDead)
                        {
                            gang15.CurrentBlip.Remove();
                        }

                        // The five-second pause comes before the pass sound and shard. The shard
                        // lasts five seconds, and the award sound and bank notice follow four
                        // seconds after it starts.
                        Wait(5000);
                        GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                        BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                        Wait(4000);
                        GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);

                        UI.Notify("~b~Job: ~w~Job complete. $7500 has been deposited in to your bank account.", false);

                        // progress returns to 0 before the money is paid, so no later pass can
                        // meet the completion check and pay again. The reward adds 7500 to the
                        // player's current money.
                        Globals.progress = 0;
                        Game.Player.Money = Game.Player.Money + 7500;

                        // After the pass, the method stays in this inner loop and keeps calling
                        // TickWhile. It ends once the player is far from gang1's body or black is
                        // cleared; either way the outer loop also ends, because black is then
                        // false.
                        while (black)
                        {
                            TickWhile();
                            Wait(5);
                            // The sweep waits until the player is more than 130 units from gang1,
                            // well outside the 40-unit radius it clears. The player's own ped and
                            // vehicle therefore lie beyond its reach. Only this radius sweep runs
                            // here; there is no pass that deletes the members by reference.
                            if (Game.Player.Character.Position.DistanceTo(gang1.Position) > 130)
                            {
                                black = false;

                                //CLEARAREAOFPEDS
                                Vector3 RemoveDispatchVehicles = gang1.GetOffsetInWorldCoords(new Vector3(0, 0, 0));
                                Ped[] RemovePed = World.GetNearbyPeds(RemoveDispatchVehicles, 40f);


                                for (int i = 0; i < RemovePed.Length; i++)
                                {
                                    RemovePed[i].Kill();
                                    RemovePed[i].Delete();
                                }
                                Vehicle[] RemoveVehicles = World.GetNearbyVehicles(RemoveDispatchVehicles, 40f);
                                foreach (Vehicle veh in RemoveVehicles)
                                {

                                    veh.Delete();

                                }
                                // break leaves the inner loop. With black now false, the outer
                                // loop stops as well and the method returns.
                                break;
                            }

                        }

                    }
                }
            }
        }
    }
}
