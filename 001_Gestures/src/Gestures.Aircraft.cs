/*
 * Runs a scripted heist: the player boards an aircraft carrier, gets past armed guards, takes a
 * Lazer jet from the runway, loses a five-star wanted level and flies the jet to a drop-off.
 * Aircraft first sets up blips, music and the shared stage value Globals.progress, and spawns the
 * jet and the guards. It then blocks in a chain of nested while loops, each of which yields with
 * Wait and calls TickWhile, while the flags black, black2 and black3 keep one stage running. The
 * stages run in order: reach the carrier, use the control point, get into the jet, bring the
 * wanted level to zero, reach the drop-off. When a stage loop sees the died field true, a cleanup
 * removes blips, stops the alarm held in Alarm_Sound2, sets progress back to 0 and sets all three
 * flags false so every loop unwinds; a successful delivery does the same after paying a random
 * reward.
 */
using System;
using GTA;
using NativeUI;
using GTA.Math;
using GTA.Native;
using System.Collections.Generic;
using System.Linq;
using GTA.NaturalMotion;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Runs the whole mission on the calling script's thread and returns only when the start-up
        /// check, a death cleanup or the pass sequence has set the loop flags false. Each Wait
        /// inside hands control back to the game so the world keeps updating while the loops poll.
        /// Globals.progress is set to 1 on entry and back to 0 on each of those exit paths.
        /// </summary>
        public void Aircraft()
        {
            // The pauses between the intro steps space the sound, the shard and the music out
            // instead of firing them in the same frame.
            Wait(1000);
            // A sound ID of -1 plays this frontend sound without keeping a handle to it; only the
            // alarm below stores an ID that can later be stopped and released.
            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer",
                "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
            // Large title and subtitle, shown for 5000 ms.
            BigMessageThread.MessageInstance.ShowSimpleShard("Heist",
                "Steal the P99 Lazer from the Aircraft Carrier.", 5000);
            Wait(1000);
            // The music event is prepared, then triggered a second later. The same MM3_START_STA
            // event is cancelled again in every death cleanup and in the pass sequence.
            Function.Call(Hash.PREPARE_MUSIC_EVENT, "MM3_START_STA");
            Wait(1000);
            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "MM3_START_STA");
            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
            UI.Notify("~b~Heist: ~w~Get on board the Aircraft Carrier and steal the P99 Lazer from the runway.");
            // Route marker to the carrier. Its coordinate is the same centre used for the 100-unit
            // zone test and for the 150-unit ped sweeps further down.
            Blip heistBlip = World.CreateBlip(new Vector3(3057, -4719, 15));
            heistBlip.Sprite = (BlipSprite)428;
            heistBlip.ShowRoute = true;
            heistBlip.Name = "Aircraft Carrier Heist";
            // Marks the control point that the player must stand within 3 units of to finish the
            // boarding stage; it is removed when the player uses it or when a cleanup runs.
            Blip boardBlip = World.CreateBlip(new Vector3(3090, -4688, 27));
            boardBlip.Name = "Anti Aircraft Controls";
            boardBlip.Sprite = (BlipSprite)521;
            // Drawn at half scale in red so it reads differently from the route blip.
            boardBlip.Scale = 0.5f;
            boardBlip.Color = BlipColor.Red;
            UI.ShowSubtitle("Get on board the ~y~Aircraft Carrier.", 5000);

            // Both must be set before the checks below: the spawn block runs only while progress
            // is still 1, and the main loop runs only while black is true.
            Globals.progress = 1;
            black = true;
            // Because progress was set to 1 just above, this test depends on died alone. When it
            // fires, progress returns to 0, so the spawn block below is skipped and the method
            // returns without entering any loop.
            if (died == true && Globals.progress == 1) //on death and for some reason the mission isn’t reset
            {
                if (heistBlip.Exists())
                {
                    heistBlip.Remove();
                }
                if (boardBlip.Exists())
                {
                    boardBlip.Remove();
                }
                Function.Call(Hash.STOP_SOUND, Alarm_Sound2);
                Function.Call(Hash.RELEASE_SOUND_ID, Alarm_Sound2);
                Globals.progress = 0;
                black2 = false;
                black3 = false;
                black = false;
                // Clears every ped within 150 units of the carrier centre and every vehicle within
                // 100 units of the jet spawn point; all later cleanups use these same two radii.
                Ped[] peds = World.GetNearbyPeds(new Vector3(3057, -4719, 15), 150);
                for (int i = 0; i < peds.Length; i++)
                {
                    peds[i].Delete();
                }
                foreach (Vehicle veh in World.GetNearbyVehicles(new Vector3(3101, -4814, 15), 100)) //removes vehicle
                {
                    veh.Delete();
                }
            }

            // Spawn block. It runs only when the start-up check did not reset progress, and every
            // stage loop is nested inside it.
            if (Globals.progress == 1)
            {
                // Hash of the HATES_PLAYER relationship group, computed once and assigned to each
                // guard below.
                int bahHash = Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");
                // Clearing first means the new guards and the new jet are placed into emptied
                // radii, not next to peds or vehicles already standing there.
                Ped[] peds = World.GetNearbyPeds(new Vector3(3057, -4719, 15), 150); //delete peds near point
                for (int i = 0; i < peds.Length; i++)
                {
                    peds[i].Delete();
                }
                foreach (Vehicle veh in World.GetNearbyVehicles(new Vector3(3101, -4814, 15), 100)) //delete vehicles near point
                {
                    veh.Delete();
                }

                // The jet model is requested before CreateVehicle uses it. The jet is placed at
                // the runway point whose 100-unit radius the vehicle sweeps clear.
                Model model = new Model(VehicleHash.Lazer);
                model.Request(10);
                Vehicle Aircraft = World.CreateVehicle(model, new Vector3(3101, -4814, 15), 25f);
                // Made invincible, so gunfire during the boarding stage cannot destroy the jet
                // that the later stages read Aircraft.Position from.
                Aircraft.IsInvincible = true;
                Blip AircraftBlip = Aircraft.AddBlip();

                // Each guard follows one pattern: model and position, heading, 100 health, a
                // weapon with 9999 rounds equipped at once, the HATES_PLAYER group, and a red
                // short-range blip at scale 0.52. Each guard keeps its own local (p3, bp and so
                // on) so that the death checks in the loop can test it by name.
                Ped p3 = World.CreatePed("s_m_m_marine_01", new Vector3(3091.50f, -4724.20f, 27.20f));
                p3.Heading = 210.2f;
                p3.Health = 100;
                // The weapon hash comes from GET_HASH_KEY on the weapon name and is cast to
                // WeaponHash, so a weapon is chosen by its game name.
                p3.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_compactrifle"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p3, bahHash);
            // AddBlip attaches the blip to the ped. CurrentBlip returns that same blip, both for
            // the styling here and for removing it once the guard is dead.
            p3.AddBlip();
            p3.CurrentBlip.Color = BlipColor.Red;
            p3.CurrentBlip.Scale = 0.52f;
            p3.CurrentBlip.IsShortRange = true;

            Ped p4 = World.CreatePed("s_m_m_marine_01", new Vector3(3092.50f, -4724.00f, 27.20f));
                p4.Heading = 171.7f;
                p4.Health = 100;
                p4.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_sawnoffshotgun"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p4, bahHash);
            p4.AddBlip();
            p4.CurrentBlip.Color = BlipColor.Red;
            p4.CurrentBlip.Scale = 0.52f;
            p4.CurrentBlip.IsShortRange = true;

            // bp stands about 1.7 units from the control point at (3090, -4688, 27). Further down
            // it is given the widest seeing range of the five tuned guards, 35.
            Ped bp = World.CreatePed("s_m_m_marine_01", new Vector3(3090.60f, -4689.60f, 27.20f));
                bp.Heading = 282.6f;
                bp.Health = 100;
                bp.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_microsmg"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, bp, bahHash);
            bp.AddBlip();
            bp.CurrentBlip.Color = BlipColor.Red;
            bp.CurrentBlip.Scale = 0.52f;
            bp.CurrentBlip.IsShortRange = true;

            Ped p2 = World.CreatePed("s_m_y_marine_01", new Vector3(3082.80f, -4686.70f, 27.2f));
                p2.Heading = 36f;
                p2.Health = 100;
                p2.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_machinepistol"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p2, bahHash);
            p2.AddBlip();
            p2.CurrentBlip.Color = BlipColor.Red;
            p2.CurrentBlip.Scale = 0.52f;
            p2.CurrentBlip.IsShortRange = true;


            // p2, p11 and bp are the guards within about 8 units of the control point. Together
            // with p3 and p4 they are the five that get short hearing and seeing ranges below.
            Ped p11 = World.CreatePed("s_m_y_marine_01", new Vector3(3085.96225f, -4690.84180f, 27.2521744f));
                p11.Heading = 192.603287f;
                p11.Health = 100;
                p11.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_revolver_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p11, bahHash);
            p11.AddBlip();
            p11.CurrentBlip.Color = BlipColor.Red;
            p11.CurrentBlip.Scale = 0.52f;
            p11.CurrentBlip.IsShortRange = true;

            // p5 and p1 are placed at a height of about 30.26, above the control point's height of
            // 27.
            Ped p5 = World.CreatePed("s_m_y_marine_01", new Vector3(3086.1995f, -4706.512f, 30.25655f));
                p5.Heading = 125.822205f;
                p5.Health = 100;
                p5.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_combatpistol"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p5, bahHash);
            p5.AddBlip();
            p5.CurrentBlip.Color = BlipColor.Red;
            p5.CurrentBlip.Scale = 0.52f;
            p5.CurrentBlip.IsShortRange = true;

            Ped p1 = World.CreatePed("s_m_m_marine_01", new Vector3(3096.04370f, -4712.775f, 30.25655f));
                p1.Heading = 192.9689f;
                p1.Health = 100;
                p1.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_assaultrifle_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p1, bahHash);
            p1.AddBlip();
            p1.CurrentBlip.Color = BlipColor.Red;
            p1.CurrentBlip.Scale = 0.52f;
            p1.CurrentBlip.IsShortRange = true;

            // From here the guards spread over lower heights: about 27, 24, 18, 15, 12, 10.7 and
            // finally 6.08. The carrier is guarded above and below the height of 15 used for the
            // jet spawn.
            Ped p6 = World.CreatePed("s_m_y_marine_03", new Vector3(3082.135f, -4707.892f, 27.2618649f));
                p6.Heading = 324.985565f;
                p6.Health = 100;
                p6.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_heavyshotgun"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p6, bahHash);
            p6.AddBlip();
            p6.CurrentBlip.Color = BlipColor.Red;
            p6.CurrentBlip.Scale = 0.52f;
            p6.CurrentBlip.IsShortRange = true;

            Ped p7 = World.CreatePed("s_m_y_marine_03", new Vector3(3082.47754f, -4706.675f, 24.2612724f));
                p7.Heading = 5.893433f;
                p7.Health = 100;
                p7.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p7, bahHash);
            p7.AddBlip();
            p7.CurrentBlip.Color = BlipColor.Red;
            p7.CurrentBlip.Scale = 0.52f;
            p7.CurrentBlip.IsShortRange = true;

            Ped pv = World.CreatePed("s_m_m_marine_01", new Vector3(3092.80054f, -4725.941f, 24.2565918f));
                pv.Heading = 198.703369f;
                pv.Health = 100;
                pv.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_smg_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, pv, bahHash);
            pv.AddBlip();
            pv.CurrentBlip.Color = BlipColor.Red;
            pv.CurrentBlip.Scale = 0.52f;
            pv.CurrentBlip.IsShortRange = true;

            Ped p21 = World.CreatePed("s_m_y_marine_03", new Vector3(3092.72900f, -4704.020f, 18.3150883f));
                p21.Heading = 63.0418167f;
                p21.Health = 100;
                p21.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_microsmg"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p21, bahHash);
            p21.AddBlip();
            p21.CurrentBlip.Color = BlipColor.Red;
            p21.CurrentBlip.Scale = 0.52f;
            p21.CurrentBlip.IsShortRange = true;

            // p13, p15, p16, p17, p18, p12, p9 and p14 stand at about 15.26, the same level as the
            // jet spawn point at z 15.
            Ped p13 = World.CreatePed("s_m_m_marine_01", new Vector3(3091.7207f, -4717.447f, 15.2625648f));
                p13.Heading = 123.693756f;
                p13.Health = 100;
                p13.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_snspistol_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p13, bahHash);
            p13.AddBlip();
            p13.CurrentBlip.Color = BlipColor.Red;
            p13.CurrentBlip.Scale = 0.52f;
            p13.CurrentBlip.IsShortRange = true;

            Ped p15 = World.CreatePed("s_m_y_marine_01", new Vector3(3095.13257f, -4739.58936f, 15.2625713f));
                p15.Heading = 101.896317f;
                p15.Health = 100;
                p15.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pumpshotgun_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p15, bahHash);
            p15.AddBlip();
            p15.CurrentBlip.Color = BlipColor.Red;
            p15.CurrentBlip.Scale = 0.52f;
            p15.CurrentBlip.IsShortRange = true;

            Ped p16 = World.CreatePed("s_m_m_marine_01", new Vector3(3051.79322f, -4756.759f, 15.2613058f));
                p16.Heading = 261.845642f;
                p16.Health = 100;
                p16.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_compactrifle"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p16, bahHash);
            p16.AddBlip();
            p16.CurrentBlip.Color = BlipColor.Red;
            p16.CurrentBlip.Scale = 0.52f;
            p16.CurrentBlip.IsShortRange = true;

            Ped p17 = World.CreatePed("s_m_y_marine_01", new Vector3(3061.28857f, -4779.48828f, 15.2617407f));
                p17.Heading = 257.188843f;
                p17.Health = 100;
                p17.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p17, bahHash);
            p17.AddBlip();
            p17.CurrentBlip.Color = BlipColor.Red;
            p17.CurrentBlip.Scale = 0.52f;
            p17.CurrentBlip.IsShortRange = true;

            Ped p18 = World.CreatePed("s_m_y_marine_01", new Vector3(3071.5718f, -4808.92871f, 15.2615757f));
                p18.Heading = 262.348419f;
                p18.Health = 100;
                p18.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_smg_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p18, bahHash);
            p18.AddBlip();
            p18.CurrentBlip.Color = BlipColor.Red;
            p18.CurrentBlip.Scale = 0.52f;
            p18.CurrentBlip.IsShortRange = true;

            // p12 is about 21 units from the jet spawn point at (3101, -4814, 15), the closest of
            // the guards to it.
            Ped p12 = World.CreatePed("s_m_y_marine_03", new Vector3(3116.07300f, -4799.74902f, 15.2615843f));
                p12.Heading = 40.73592f;
                p12.Health = 100;
                p12.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_pistol50"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p12, bahHash);
            p12.AddBlip();
            p12.CurrentBlip.Color = BlipColor.Red;
            p12.CurrentBlip.Scale = 0.52f;
            p12.CurrentBlip.IsShortRange = true;

            Ped p9 = World.CreatePed("s_m_y_marine_03", new Vector3(3073.42554f, -4662.675781f, 15.2614374f));
                p9.Heading = 75.33299f;
                p9.Health = 100;
                p9.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p9, bahHash);
            p9.AddBlip();
            p9.CurrentBlip.Color = BlipColor.Red;
            p9.CurrentBlip.Scale = 0.52f;
            p9.CurrentBlip.IsShortRange = true;

            Ped p14 = World.CreatePed("s_m_m_marine_01", new Vector3(3081.6272f, -4706.905f, 15.2623243f));
                p14.Heading = 105.007233f;
                p14.Health = 100;
                p14.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p14, bahHash);
            p14.AddBlip();
            p14.CurrentBlip.Color = BlipColor.Red;
            p14.CurrentBlip.Scale = 0.52f;
            p14.CurrentBlip.IsShortRange = true;

            Ped p20 = World.CreatePed("s_m_y_marine_03", new Vector3(3095.81079f, -4706.141f, 12.2439814f));
                p20.Heading = 36.60144f;
                p20.Health = 100;
                p20.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p20, bahHash);
            p20.AddBlip();
            p20.CurrentBlip.Color = BlipColor.Red;
            p20.CurrentBlip.Scale = 0.52f;
            p20.CurrentBlip.IsShortRange = true;

            Ped p22 = World.CreatePed("s_m_y_marine_03", new Vector3(3082.69946f, -4704.649f, 10.7274132f));
                p22.Heading = 103.212173f;
                p22.Health = 100;
                p22.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p22, bahHash);
            p22.AddBlip();
            p22.CurrentBlip.Color = BlipColor.Red;
            p22.CurrentBlip.Scale = 0.52f;
            p22.CurrentBlip.IsShortRange = true;

            Ped p23 = World.CreatePed("s_m_y_marine_01", new Vector3(3070.86304f, -4688.11523f, 10.7274361f));
                p23.Heading = 112.785545f;
                p23.Health = 100;
                p23.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p23, bahHash);
            p23.AddBlip();
            p23.CurrentBlip.Color = BlipColor.Red;
            p23.CurrentBlip.Scale = 0.52f;
            p23.CurrentBlip.IsShortRange = true;

            // p24, p25, p8, p10 and p19 are placed at about 6.08, the lowest guard height.
            Ped p24 = World.CreatePed("s_m_m_marine_01", new Vector3(3065.47778f, -4688.51270f, 6.0773244f));
                p24.Heading = 187.0766f;
                p24.Health = 100;
                p24.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p24, bahHash);
            p24.AddBlip();
            p24.CurrentBlip.Color = BlipColor.Red;
            p24.CurrentBlip.Scale = 0.52f;
            p24.CurrentBlip.IsShortRange = true;

            // p25's spawn point matches, after rounding, the coordinate the alarm klaxon is played
            // from below.
            Ped p25 = World.CreatePed("s_m_y_marine_01", new Vector3(3055.64355f, -4704.30957f, 6.0772605f));
                p25.Heading = 200.4085f;
                p25.Health = 100;
                p25.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p25, bahHash);
            p25.AddBlip();
            p25.CurrentBlip.Color = BlipColor.Red;
            p25.CurrentBlip.Scale = 0.52f;
            p25.CurrentBlip.IsShortRange = true;

            Ped p8 = World.CreatePed("s_m_y_marine_01", new Vector3(3041.16162f, -4688.55176f, 6.07727051f));
                p8.Heading = 281.608063f;
                p8.Health = 100;
                p8.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p8, bahHash);
            p8.AddBlip();
            p8.CurrentBlip.Color = BlipColor.Red;
            p8.CurrentBlip.Scale = 0.52f;
            p8.CurrentBlip.IsShortRange = true;

            Ped p10 = World.CreatePed("s_m_m_marine_01", new Vector3(3074.45581f, -4728.729f, 6.077323f));
                p10.Heading = 162.308136f;
                p10.Health = 100;
                p10.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p10, bahHash);
            p10.AddBlip();
            p10.CurrentBlip.Color = BlipColor.Red;
            p10.CurrentBlip.Scale = 0.52f;
            p10.CurrentBlip.IsShortRange = true;

            Ped p19 = World.CreatePed("s_m_y_marine_03", new Vector3(3069.46826f, -4765.535f, 6.0773244f));
                p19.Heading = 236.384384f;
                p19.Health = 100;
                p19.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p19, bahHash);
            p19.AddBlip();
            p19.CurrentBlip.Color = BlipColor.Red;
            p19.CurrentBlip.Scale = 0.52f;
            p19.CurrentBlip.IsShortRange = true;

            Ped p26 = World.CreatePed("s_m_y_marine_03", new Vector3(3077.68970f, -4710.65f, 10.7420931f));
                p26.Heading = 139.688217f;
                p26.Health = 100;
                p26.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, "weapon_specialcarbine_mk2"), 9999, true, false);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p26, bahHash);
            p26.AddBlip();
            p26.CurrentBlip.Color = BlipColor.Red;
            p26.CurrentBlip.Scale = 0.52f;
            p26.CurrentBlip.IsShortRange = true;

            // Only p3, p4, bp, p2 and p11 get explicit senses: 5 units of hearing, and 30 units of
            // seeing, 35 for bp. The other guards keep the ranges the game gives them.
            Function.Call(Hash.SET_PED_HEARING_RANGE, p3, 5f);
                Function.Call(Hash.SET_PED_HEARING_RANGE, p4, 5f);
                Function.Call(Hash.SET_PED_HEARING_RANGE, bp, 5f);
                Function.Call(Hash.SET_PED_HEARING_RANGE, p2, 5f);
                Function.Call(Hash.SET_PED_HEARING_RANGE, p11, 5f);
            Function.Call(Hash.SET_PED_SEEING_RANGE, p3, 30f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, p4, 30f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, bp, 35f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, p2, 30f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, p11, 30f);

                // Main stage loop. Each pass calls TickWhile, yields for 5 ms, then recomputes
                // three distance tests from the player's current position. It ends only when black
                // is set false, by a death cleanup or by the pass sequence.
                while (black)
                {
                    TickWhile();
                    Wait(5);
                    // Zone test: within 100 units of the carrier centre. The control point is
                    // about 47 units from that centre, so standing within 3 units of it always
                    // satisfies this test as well.
                    var isPlayerNearMissionZone = Game.Player.Character.Position.DistanceTo(new Vector3(3057, -4719, 15)) < 100;
                    var isPlayerNearBoardBlip = Game.Player.Character.Position.DistanceTo(new Vector3(3090, -4688, 27)) < 3;
                    // True in the ring between 3 and 15 units of the control point, where the
                    // player is told to approach it; inside 3 units isPlayerNearBoardBlip takes
                    // over. At 10 units only the subtitle shows, at 2 units only the help prompt,
                    // and at exactly 3 neither is true.
                    var truePlayerNearBoardBlip = Game.Player.Character.Position.DistanceTo(new Vector3(3090, -4688, 27)) > 3 &&
                                              Game.Player.Character.Position.DistanceTo(new Vector3(3090, -4688, 27)) <
                                              15;

                    // The death check, the control point and every later stage are nested in this
                    // block, so none of them starts while the player is more than 100 units from
                    // the carrier centre.
                    if (isPlayerNearMissionZone)
                    {
                        // Reissued on every 5 ms pass, so the subtitle stays on screen for as long
                        // as the player remains in the zone.
                        UI.ShowSubtitle("Take out the ~r~guards ~w~and make your way to the ~y~control tower.", 5000);
                        // Each dead guard's red blip is removed, so the map shows only the guards
                        // still alive.
                        if (p3.IsDead)
                        {
                            p3.CurrentBlip.Remove();
                        }
                        if (p4.IsDead)
                        {
                            p4.CurrentBlip.Remove();
                        }
                        if (bp.IsDead)
                        {
                            bp.CurrentBlip.Remove();
                        }
                        if (p2.IsDead)
                        {
                            p2.CurrentBlip.Remove();
                        }
                        if (p11.IsDead)
                        {
                            p11.CurrentBlip.Remove();
                        }
                        if (p5.IsDead)
                        {
                            p5.CurrentBlip.Remove();
                        }
                        if (p1.IsDead)
                        {
                            p1.CurrentBlip.Remove();
                        }
                        if (p6.IsDead)
                        {
                            p6.CurrentBlip.Remove();
                        }
                        if (p7.IsDead)
                        {
                            p7.CurrentBlip.Remove();
                        }
                        if (pv.IsDead)
                        {
                            pv.CurrentBlip.Remove();
                        }
                        if (p21.IsDead)
                        {
                            p21.CurrentBlip.Remove();
                        }
                        if (p13.IsDead)
                        {
                            p13.CurrentBlip.Remove();
                        }
                        if (p15.IsDead)
                        {
                            p15.CurrentBlip.Remove();
                        }
                        if (p16.IsDead)
                        {
                            p16.CurrentBlip.Remove();
                        }
                        if (p17.IsDead)
                        {
                            p17.CurrentBlip.Remove();
                        }
                        if (p18.IsDead)
                        {
                            p18.CurrentBlip.Remove();
                        }
                        if (p12.IsDead)
                        {
                            p12.CurrentBlip.Remove();
                        }
                        if (p9.IsDead)
                        {
                            p9.CurrentBlip.Remove();
                        }
                        if (p14.IsDead)
                        {
                            p14.CurrentBlip.Remove();
                        }
                        if (p20.IsDead)
                        {
                            p20.CurrentBlip.Remove();
                        }
                        if (p22.IsDead)
                        {
                            p22.CurrentBlip.Remove();
                        }
                        if (p23.IsDead)
                        {
                            p23.CurrentBlip.Remove();
                        }
                        if (p24.IsDead)
                        {
                            p24.CurrentBlip.Remove();
                        }
                        if (p25.IsDead)
                        {
                            p25.CurrentBlip.Remove();
                        }
                        if (p8.IsDead)
                        {
                            p8.CurrentBlip.Remove();
                        }
                        if (p10.IsDead)
                        {
                            p10.CurrentBlip.Remove();
                        }
                        if (p19.IsDead)
                        {
                            p19.CurrentBlip.Remove();
                        }
                        if (p26.IsDead)
                        {
                            p26.CurrentBlip.Remove();
                        }
                        // Alarm trigger: true as soon as any one guard is dead, for example with
                        // only p26 killed.
                        if (p3.IsDead || p4.IsDead || bp.IsDead || p2.IsDead || p11.IsDead || p5.IsDead || p1.IsDead ||
                        p6.IsDead || p7.IsDead || pv.IsDead || p21.IsDead || p13.IsDead || p15.IsDead || p16.IsDead || p17.IsDead || p18.IsDead ||
                        p12.IsDead || p9.IsDead || p14.IsDead || p20.IsDead || p22.IsDead || p23.IsDead || p24.IsDead || p25.IsDead ||
                        p8.IsDead || p10.IsDead || p19.IsDead || p26.IsDead)
                        {
                            // Setting the wanted level to 5 below makes this test fail on later
                            // passes. The banks are requested and a klaxon started once, and again
                            // only if the level falls below 5 while a guard is dead and the player
                            // is in the zone. The request results are not read; the one-second
                            // pause comes before the klaxon is played.
                            if (Game.Player.WantedLevel < 5)
                            {
                                //alarms
                                Function.Call<bool>(Hash.REQUEST_SCRIPT_AUDIO_BANK, "Alarms", 0, -1);
                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "DLC_HEIST_FLEECA_SOUNDSET", 0, -1);
                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "DLC_HEIST_AIRCRAFT_CARRIER_ALARM", 0, -1);
                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "ALARMS_SOUNDSET", 0, -1);
                                Function.Call<bool>(Hash.REQUEST_SCRIPT_AUDIO_BANK, "alarm_klaxon_07", 0, -1);
                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "DLC_Hei_ACC_Klaxon", 0, -1);
                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "DLC_Hei_ACC_Klaxon_B", 0, -1);
                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "DLC_HEIST_AIRCRAFT_CARRIER_ALARM_HOLD", 0, -1);
                                Wait(1000);
                                Alarm_Sound2 = -1;
                                // The ID from GET_SOUND_ID is kept in the field so that the death
                                // cleanups and the pass sequence can stop and release this sound.
                                Alarm_Sound2 = Function.Call<int>(Hash.GET_SOUND_ID);
                                // The klaxon plays from a fixed point on the carrier rather than
                                // from an entity, so its source stays there wherever the player
                                // goes.
                                Function.Call(Hash.PLAY_SOUND_FROM_COORD, Alarm_Sound2, "ALARMS_KLAXON_07_FAR", 3055.6436f, -4704.31f, 6.0773f, 0, 0, 0, 0);
                                //set cops
                                Game.Player.IgnoredByPolice = false;
                                // Police are no longer ignored, and the cap is raised to 5 before
                                // the level is set, so the level of 5 is not held down by a lower
                                // cap.
                                Game.MaxWantedLevel = 5;
                                Game.Player.WantedLevel = 5;
                            }
                        }
                        // Death cleanup for the boarding stage. It removes the blips, stops the
                        // music and the alarm, resets progress and all three flags, then kills and
                        // deletes the peds in the 150-unit radius and deletes the vehicles near
                        // the jet spawn. The rest of this pass still runs with the distances
                        // computed before the cleanup; the loop then ends because black is false.
                        if (died == true)
                        {
                            if (boardBlip.Exists())
                            {
                                boardBlip.Remove();
                            }
                            // Music is stopped by preparing and then triggering MM3_STOP, after
                            // which both MM3 events are cancelled. The same four steps recur in
                            // each later cleanup and in the pass sequence.
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "MM3_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "MM3_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "MM3_START_STA");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "MM3_STOP");
                            if (heistBlip.Exists())
                            {
                                heistBlip.Remove();
                            }
                            // Stopping and then releasing frees the handle that GET_SOUND_ID gave
                            // out.
                            Function.Call(Hash.STOP_SOUND, Alarm_Sound2);
                            Function.Call(Hash.RELEASE_SOUND_ID, Alarm_Sound2);
                            Globals.progress = 0;
                            black2 = false;
                            black = false;
                            black3 = false;
                            // peds is reassigned from the spawn block. The array is captured once,
                            // and both passes, kill then delete, run over that same set of peds.
                            peds = World.GetNearbyPeds(new Vector3(3057, -4719, 15), 150);
                            foreach (Ped ped in peds)
                            {
                                ped.Kill();
                            }
                            foreach (Ped ped in peds)
                            {
                                ped.Delete();
                            }
                            //remove spawned vehicles
                            foreach (Vehicle veh in World.GetNearbyVehicles(new Vector3(3101, -4814, 15), 100))
                            {
                                veh.Delete();
                            }
                        }
                    if (truePlayerNearBoardBlip)
                    {
                        UI.ShowSubtitle("Disable the ~b~anti aircraft weapons.", 5000);
                    }

                    // Inside 3 units the context prompt is shown every pass, and one press starts
                    // the jet stage.
                    if (isPlayerNearBoardBlip)
                    {
                        DisplayHelpText("Press ~INPUT_CONTEXT~ to disable the anti aircraft weapons.");
                        // IsControlJustPressed reports only the pass on which the button goes
                        // down, not a button that is being held.
                        if (Game.IsControlJustPressed(2, GTA.Control.Context))
                        {
                            GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, 1000, "spl_stun_npc_master", 0, 1);
                            // The control point blip is removed once the controls are used. black2
                            // then holds the player in the jet stage loop below, and the main loop
                            // does not resume until black2 is false.
                            if (boardBlip.Exists())
                            {
                                boardBlip.Remove();
                            }
                            black2 = true;
                            while (black2)
                            {
                                TickWhile();
                                Wait(5);
                                // Death during the jet stage runs the same cleanup. Here the
                                // player character is left out of the deletion, and continue sends
                                // control back to the while test, which fails because black2 is
                                // now false.
                                if (died == true)
                                {
                                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "MM3_STOP");
                                    Wait(500);
                                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "MM3_STOP");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "MM3_START_STA");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "MM3_STOP");
                                    if (heistBlip.Exists())
                                    {
                                        heistBlip.Remove();
                                    }
                                    Function.Call(Hash.STOP_SOUND, Alarm_Sound2);
                                    Function.Call(Hash.RELEASE_SOUND_ID, Alarm_Sound2);
                                    Globals.progress = 0;
                                    black2 = false;
                                    black3 = false;
                                    black = false;
                                    // A new name is needed because a local named peds is already
                                    // declared in the enclosing spawn block, and C# does not allow
                                    // a nested scope to redeclare it.
                                    Ped[] deckPeds = World.GetNearbyPeds(new Vector3(3057, -4719, 15), 150);
                                    foreach (Ped ped in deckPeds)
                                    {
                                        ped.Kill();
                                    }
                                    foreach (Ped ped in deckPeds)
                                    {
                                        // The 150-unit radius takes in the player while on the
                                        // carrier, so the player is skipped here.
                                        if (ped != Game.Player.Character)
                                        {
                                            ped.Delete();
                                        }
                                    }
                                    //remove spawned vehicles
                                    foreach (Vehicle veh in World.GetNearbyVehicles(new Vector3(3101, -4814, 15), 100))
                                    {
                                        veh.Delete();
                                    }
                                    continue;
                                }
                                // The jet counts as taken when the player is within 1 unit of the
                                // jet's position; this is rechecked on every 5 ms pass.
                                var inJet = Game.Player.Character.Position.DistanceTo(Aircraft.Position) < 1;
                                UI.ShowSubtitle("Steal the ~b~P99 Lazer ~w~from the ~y~runway.", 5000);

                                // Taking the jet removes the carrier route, forces a wanted level
                                // of 5 in the same way as the alarm, and hands control to the
                                // black3 loop.
                                if (inJet)
                                {
                                    if (heistBlip.Exists())
                                    {
                                        heistBlip.Remove();
                                    }
                                    Game.Player.IgnoredByPolice = false;
                                    Game.MaxWantedLevel = 5;
                                    Game.Player.WantedLevel = 5;
                                    UI.ShowSubtitle("Lose the Cops.", 5000);
                                    black3 = true;

                                    // Lose-the-cops loop. TickWhile runs before the death check,
                                    // and the death cleanup here has no continue. After a cleanup
                                    // the pass still waits 5 ms, then the black3 test in the
                                    // condition below is false, so the drop-off stage is not
                                    // entered and the loop ends.
                                    while (black3)
                                    {
                                        TickWhile();
                                        if (died == true)
                                        {
                                            if (boardBlip.Exists())
                                            {
                                                boardBlip.Remove();
                                            }
                                            // Same cleanup as in the boarding stage, including
                                            // removal of the control point blip if it still
                                            // exists.
                                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "MM3_STOP");
                                            Wait(500);
                                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "MM3_STOP");
                                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "MM3_START_STA");
                                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "MM3_STOP");
                                            if (heistBlip.Exists())
                                            {
                                                heistBlip.Remove();
                                            }
                                            Function.Call(Hash.STOP_SOUND, Alarm_Sound2);
                                            Function.Call(Hash.RELEASE_SOUND_ID, Alarm_Sound2);
                                            Globals.progress = 0;
                                            black2 = false;
                                            black3 = false;
                                            black = false;
                                            peds = World.GetNearbyPeds(new Vector3(3057, -4719, 15), 150);
                                            foreach (Ped ped in peds)
                                            {
                                                ped.Kill();
                                            }
                                            foreach (Ped ped in peds)
                                            {
                                                ped.Delete();
                                            }
                                            //remove spawned vehicles
                                            foreach (Vehicle veh in World.GetNearbyVehicles(new Vector3(3101, -4814, 15),
                                                100))
                                            {
                                                veh.Delete();
                                            }
                                        }
                                        Wait(5);

                                        // Entered on the first pass on which the wanted level is 0
                                        // while this stage is still active. The drop-off blip is
                                        // created here, and then the delivery loop starts.
                                        if (black3 && Game.Player.WantedLevel < 1)
                                        {
                                            //drop off blip
                                            Blip copBlip = World.CreateBlip(new Vector3(-978.2424f, -2995.977f, 13.9451f));
                                            // Yellow blip with a route, so the GPS leads to the
                                            // drop-off from wherever the wanted level was lost.
                                            copBlip.Color = BlipColor.Yellow;
                                            copBlip.Name = "P99 Lazer drop off";
                                            copBlip.ShowRoute = true;
                                            // black2 is reused for the delivery loop. The jet
                                            // stage loop that set it first is still waiting
                                            // further out, so when the pass sequence or a death
                                            // clears black2, both loops end together.
                                            black2 = true;
                                            while (black2)
                                            {
                                                // Death during delivery runs the same cleanup as the
                                                // earlier stages. The loop ends once its while test
                                                // sees black2 false.
                                                if (died == true)
                                                {
                                                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "MM3_STOP");
                                                    Wait(500);
                                                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "MM3_STOP");
                                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "MM3_START_STA");
                                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "MM3_STOP");
                                                    if (heistBlip.Exists())
                                                    {
                                                        heistBlip.Remove();
                                                    }
                                                    Function.Call(Hash.STOP_SOUND, Alarm_Sound2);
                                                    Function.Call(Hash.RELEASE_SOUND_ID, Alarm_Sound2);
                                                    Globals.progress = 0;
                                                    black2 = false;
                                                    black3 = false;
                                                    black = false;
                                                    peds = World.GetNearbyPeds(new Vector3(3057, -4719, 15), 150);
                                                    foreach (Ped ped in peds)
                                                    {
                                                        ped.Kill();
                                                    }
                                                    foreach (Ped ped in peds)
                                                    {
                                                        ped.Delete();
                                                    }
                                                    //remove spawned vehicles
                                                    foreach (Vehicle veh in World.GetNearbyVehicles(new Vector3(3101, -4814, 15),
                                                        100))
                                                    {
                                                        veh.Delete();
                                                    }
                                                }
                                                // In this loop the death check runs before
                                                // TickWhile, the reverse of the order in the
                                                // lose-the-cops loop.
                                                TickWhile();
                                                // Delivery succeeds anywhere within 40 units of the
                                                // drop-off point, measured from the player's
                                                // position.
                                                var atDropOff = Game.Player.Character.Position.DistanceTo(new Vector3(-978.2424f, -2995.977f, 13.9451f)) < 40;
                                                Wait(5);
                                                // Reissued every pass until the player reaches the
                                                // drop-off.
                                                UI.ShowSubtitle("Deliver the ~b~P99 Lazer ~w~to the ~y~drop off.", 5000);
                                                // Pass sequence: stop the music, fade out, clear the
                                                // jet and the carrier area while the screen is dark,
                                                // fade back in, then pay the reward and end every
                                                // loop.
                                                if (atDropOff)
                                                {
                                                    if (boardBlip.Exists())
                                                    {
                                                        boardBlip.Remove();
                                                    }
                                                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "MM3_STOP");
                                                    Wait(500);
                                                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "MM3_STOP");
                                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "MM3_START_STA");
                                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "MM3_STOP");
                                                    Wait(1000);
                                                    // Each fade is followed by a Wait of the same
                                                    // length, so the deletions happen after the screen
                                                    // is fully dark and the reward is shown after it is
                                                    // fully visible again.
                                                    Game.FadeScreenOut(1000);
                                                    Wait(1000);
                                                    // The drop-off blip is removed once the screen is
                                                    // dark.
                                                    copBlip.Remove();
                                                    // An offset of 0,0,0 gives the jet's current world
                                                    // position. The 10 unit sweep removes the jet and
                                                    // the peds near it, other than the player, wherever
                                                    // it was delivered.
                                                    var pos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, Aircraft, 0, 0, 0);
                                                    Ped[] nearbyPeds = World.GetNearbyPeds(pos, 10);
                                                    foreach (Ped ped in nearbyPeds)
                                                    {
                                                        if (ped != Game.Player.Character)
                                                        {
                                                            ped.Delete();
                                                        }
                                                    }
                                                    foreach (Vehicle veh in World.GetNearbyVehicles(pos, 10))
                                                    {
                                                        veh.Delete();
                                                    }
                                                    // The carrier area is swept again with the same
                                                    // radii as in the cleanups, removing any guards
                                                    // still alive and any vehicle left near the jet
                                                    // spawn point.
                                                    peds = World.GetNearbyPeds(new Vector3(3057, -4719, 15), 150);
                                                    foreach (Ped ped in peds)
                                                    {
                                                        ped.Delete();
                                                    }
                                                    //remove spawned vehicles
                                                    foreach (Vehicle veh in World.GetNearbyVehicles(new Vector3(3101, -4814, 15),
                                                        100))
                                                    {
                                                        veh.Delete();
                                                    }
                                                    // progress returns to 0 while the screen is still
                                                    // faded, before the reward is shown.
                                                    Globals.progress = 0;
                                                    Wait(2000);
                                                    Game.FadeScreenIn(1000);
                                                    Wait(1000);
                                                    var rnd = new Random();
                                                    // Random.Next excludes its upper bound, so the
                                                    // reward lies between 250000 and 749999. A new
                                                    // Random is created for this single draw.
                                                    var reward = rnd.Next(250000, 750000);
                                                    // Sound, shard and money are given in that order;
                                                    // the shard shows HEIST PASSED for 5000 ms.
                                                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                                                    NativeUI.BigMessageThread.MessageInstance.ShowColoredShard("HEIST PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                                                    // The reward is added to the player's current money;
                                                    // the balance is not overwritten.
                                                    Game.Player.Money += reward;
                                                    Wait(1000);
                                                    // Clearing all three flags ends, in turn, the
                                                    // delivery loop, the lose-the-cops loop, the jet
                                                    // stage loop and the main loop, and the method then
                                                    // returns.
                                                    black = false;
                                                    black2 = false;
                                                    black3 = false;
                                                    // The alarm ID is stopped and released after the
                                                    // flags are cleared, and the heist blip is removed
                                                    // if it still exists.
                                                    Function.Call(GTA.Native.Hash.STOP_SOUND, Alarm_Sound2);
                                                    Function.Call(GTA.Native.Hash.RELEASE_SOUND_ID, Alarm_Sound2);
                                                    if (heistBlip.Exists())
                                                    {
                                                        heistBlip.Remove();
                                                    }
                                                }
                                            }
                                        }

                                    }
                                }

                            }
                        }
                    }
                    }
                }
            }
        }
    }
}
