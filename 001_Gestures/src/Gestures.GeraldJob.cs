/*
 * Turns a random spot from a fixed list of 31 into a steal-and-deliver job, storing the spot in
 * the shared Globals.xpos, Globals.ypos and Globals.zpos fields. It clears that area, then places
 * a package pickup, a green route blip and ten hostile guards that wander around the spot. Nested
 * polling loops follow, and each pass calls TickWhile and Wait(5): the first loop waits for the
 * pickup to vanish, and the second sends the player to a fixed drop-off, with separate checks for
 * when they are wanted and when they are not. A delivery fades the screen, plays one of four
 * cutscenes with three hidden helper peds held in class fields, and then pays a random sum. Each
 * exit, passed or failed, clears black and sets Globals.progress to 0.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime;
using GTA;
using GTA.Native;
using GTA.Math;
using NativeUI;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Runs the whole job inside one call, and only returns once the job is passed or
        /// cancelled. Wait yields to the game between steps, so the loops below hold the script
        /// until one of the flag-clearing exits is reached.
        /// </summary>
        public void GeraldJob()
        {
            // The method starts with a one-second pause before any sound or message. It returns
            // only when the job ends, so each Wait in it also holds up the code that called it.
            Wait(1000);
        // The intro sound and shard are shown first. The music is then prepared and triggered with
        // 1 second gaps in between.
        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
        // The shard lasts 5000 ms, but the script waits only 1000 ms after it. The music prepare
        // and trigger steps therefore run while the shard is still on screen.
        BigMessageThread.MessageInstance.ShowSimpleShard("Gerald", "Steal the coke and deliver it to Gerald.", 5000);
        Wait(1000);
        // A music event is prepared first and triggered one second later. Every exit path uses the
        // same prepare, wait, trigger order for AHP1_STOP.
        Function.Call(Hash.PREPARE_MUSIC_EVENT, "AHP1_START");
        Wait(1000);
        // The start event triggered here is cancelled again on each exit by CANCEL_MUSIC_EVENT,
        // together with the stop event.
        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "AHP1_START");
            Wait(1000);

            // The upper bound is exclusive, so message is 1 to 6 and each of the six messages below
            // has an equal chance.
            int message = new Random().Next(1, 7);
            // Only one of these branches can match, because message is a single value from 1 to 6.
            // The icon name, sender and trailing arguments are the same in all six, so changing
            // the sender means editing each branch.
            if (message == 1)
            {
                SendPictureNotification("These skanky ass slangers been on my hit list for a long time.", "CHAR_MP_GERALD", 0, 1, "Gerald", "");
                // The text tone plays straight after the notification, with no wait between them.
                // The pair repeats unchanged in every branch.
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
            }
            if (message == 2)
            {
                SendPictureNotification("You find anything interesting, bring it my way.", "CHAR_MP_GERALD", 0, 1, "Gerald", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
            }
            if (message == 3)
            {
                SendPictureNotification("These fools got a rep. But don't sweat it. They just a bunch of raggedy ass clowns.", "CHAR_MP_GERALD", 0, 1, "Gerald", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
            }
            if (message == 4)
            {
                SendPictureNotification("We settle this score right, no one steals from us again.", "CHAR_MP_GERALD", 0, 1, "Gerald", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
            }
            if (message == 5)
            {
                SendPictureNotification("We pull this off, we sipping on the sweet life. Selling off stock like its '08 baby.", "CHAR_MP_GERALD", 0, 1, "Gerald", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
            }
            if (message == 6)
            {
                SendPictureNotification("Keep your eye on the prize. Go in hard, go in sneaky, go in with a bunch of flowers, idgaf..", "CHAR_MP_GERALD", 0, 1, "Gerald", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
            }

       
            // This Random is separate from the one used for the message pick. Its only job is to
            // choose the spot.
            Random random = new Random();
            // Random.Next excludes its upper bound, so randDel is 1 to 31 and exactly one of the
            // 31 spots below is picked. If a spot is added, raise the bound to match. Otherwise
            // the new spot is never chosen, or an unmatched value leaves Globals holding whatever
            // an earlier run stored there.
            int randDel = random.Next(1, 32);
            // These values go into shared Globals fields rather than locals, because every cleanup
            // branch later reads them back to find the area to clear. They must stay unchanged
            // until the job ends.
            if (randDel == 1) { Globals.xpos = -1509.359f; Globals.ypos = -330.8877f; Globals.zpos = 44.89938f; Globals.heading = 175f; }
            // Each branch writes all four Globals fields for one spot. Spots 1 to 3 have their own
            // headings, and every later spot uses 39. Example: randDel = 10 stores (34.04561,
            // -1032.817, 28.50137). The pickup then sits at z 29.30137, and the guards and coke
            // blip use the unraised point.
            if (randDel == 2) { Globals.xpos = -1462.827f; Globals.ypos = -369.9706f; Globals.zpos = 38.46359f; Globals.heading = 259f; }
            if (randDel == 3) { Globals.xpos = -1205.322f; Globals.ypos = -337.1668f; Globals.zpos = 41.11983f; Globals.heading = 230f; }
            if (randDel == 4) { Globals.xpos = -1191.704f; Globals.ypos = -509.3152f; Globals.zpos = 34.56616f; Globals.heading = 39f; }
            if (randDel == 5) { Globals.xpos = -731.4285f; Globals.ypos = -289.5436f; Globals.zpos = 35.94846f; Globals.heading = 39f; }
            if (randDel == 6) { Globals.xpos = -457.6302f; Globals.ypos = -54.11558f; Globals.zpos = 43.52047f; Globals.heading = 39f; }
            if (randDel == 7) { Globals.xpos = -374.7924f; Globals.ypos = -87.07333f; Globals.zpos = 44.66338f; Globals.heading = 39f; }
            if (randDel == 8) { Globals.xpos = -162.7775f; Globals.ypos = -156.5382f; Globals.zpos = 92.70242f; Globals.heading = 39f; }
            if (randDel == 9) { Globals.xpos = 11.64568f; Globals.ypos = -439.6306f; Globals.zpos = 54.28996f; Globals.heading = 39f; }
            if (randDel == 10) { Globals.xpos = 34.04561f; Globals.ypos = -1032.817f; Globals.zpos = 28.50137f; Globals.heading = 39f; }
            if (randDel == 11) { Globals.xpos = -136.3795f; Globals.ypos = -982.9294f; Globals.zpos = 26.27523f; Globals.heading = 39f; }
            if (randDel == 12) { Globals.xpos = -153.4258f; Globals.ypos = -1073.901f; Globals.zpos = 41.13926f; Globals.heading = 39f; }
            if (randDel == 13) { Globals.xpos = -149.7313f; Globals.ypos = -959.7623f; Globals.zpos = 268.1352f; Globals.heading = 39f; }
            if (randDel == 14) { Globals.xpos = 18.36738f; Globals.ypos = -1084.83f; Globals.zpos = 37.15216f; Globals.heading = 39f; }
            if (randDel == 15) { Globals.xpos = 170.8037f; Globals.ypos = -1214.528f; Globals.zpos = 28.29508f; Globals.heading = 39f; }
            if (randDel == 16) { Globals.xpos = 129.6726f; Globals.ypos = -1190.894f; Globals.zpos = 28.5029f; Globals.heading = 39f; }
            if (randDel == 17) { Globals.xpos = 1663.355f; Globals.ypos = 1.472054f; Globals.zpos = 172.7751f; Globals.heading = 39f; }
            if (randDel == 18) { Globals.xpos = 1234.073f; Globals.ypos = -459.2108f; Globals.zpos = 65.65694f; Globals.heading = 39f; }
            if (randDel == 19) { Globals.xpos = 18.21844f; Globals.ypos = -1313.837f; Globals.zpos = 28.2573f; Globals.heading = 39f; }
            if (randDel == 20) { Globals.xpos = 248.413f; Globals.ypos = -1970.833f; Globals.zpos = 20.92979f; Globals.heading = 39f; }
            if (randDel == 21) { Globals.xpos = 318.1996f; Globals.ypos = -2096.917f; Globals.zpos = 16.69057f; Globals.heading = 39f; }
            if (randDel == 22) { Globals.xpos = 702.2603f; Globals.ypos = -1546.574f; Globals.zpos = 8.708635f; Globals.heading = 39f; }
            if (randDel == 23) { Globals.xpos = 921.425f; Globals.ypos = -1584.613f; Globals.zpos = 29.37758f; Globals.heading = 39f; }
            if (randDel == 24) { Globals.xpos = 986.8202f; Globals.ypos = -1924.07f; Globals.zpos = 30.13456f; Globals.heading = 39f; }
            if (randDel == 25) { Globals.xpos = 951.7451f; Globals.ypos = -2534.271f; Globals.zpos = 27.30267f; Globals.heading = 39f; }
            if (randDel == 26) { Globals.xpos = 1240.991f; Globals.ypos = -3009.853f; Globals.zpos = 8.319259f; Globals.heading = 39f; }
            if (randDel == 27) { Globals.xpos = 497.868f; Globals.ypos = -2144.433f; Globals.zpos = 4.917534f; Globals.heading = 39f; }
            if (randDel == 28) { Globals.xpos = 338.1632f; Globals.ypos = -1995.026f; Globals.zpos = 22.51847f; Globals.heading = 39f; }
            if (randDel == 29) { Globals.xpos = 533.7015f; Globals.ypos = -1630.749f; Globals.zpos = 33.3315f; Globals.heading = 39f; }
            if (randDel == 30) { Globals.xpos = 935.8758f; Globals.ypos = -1167.794f; Globals.zpos = 24.7811f; Globals.heading = 39f; }
            if (randDel == 31) { Globals.xpos = 1077.072f; Globals.ypos = -687.4415f; Globals.zpos = 56.57308f; Globals.heading = 39f; }
            // The method yields for 200 ms after storing the spot and before it looks for anything
            // near it.
            Wait(200);
            // The 30 unit radius around the chosen spot is cleared of every ped and vehicle before
            // anything is spawned. Every cleanup path below clears the same Globals point, of peds
            // within 65 units, the farthest the guards are sent to wander, so it also removes them.
            var deleteNearby = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30);
            // Every ped found within 30 units is deleted here, before the guards exist. The guards
            // therefore never appear in this list.
            for (int deli = 0; deli < deleteNearby.Length; deli++)
            {
                deleteNearby[deli].Delete();
            }
            // Vehicles are cleared with the same 30-unit radius. The exit paths also use 30 for
            // vehicles but widen the ped radius to 65.
            var deletenearbycar = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30);
            foreach (Vehicle deletecar in deletenearbycar)
            {
                deletecar.Delete();
            }
            // The pickup is raised 0.8 above the stored point, so the package sits a little above
            // the spot that the guards and the blip use.
            Pickup pickup = World.CreatePickup(PickupType.CustomScript, new Vector3(Globals.xpos, Globals.ypos, Globals.zpos +0.8f), new Model("prop_drug_package_02"), 1000);
            Blip blip;
        // The coke blip is made at the stored world point and is not attached to the pickup, so it
        // only goes away through the explicit Remove calls in the later branches.
        blip = World.CreateBlip(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
        // The sprite is set by a numeric cast. The guard blips keep their default sprite and
        // differ from this one only in colour, scale and range.
        blip.Sprite = (BlipSprite)514;
        blip.Color = BlipColor.Green;
        blip.Name = "Coke";
        // Turning on ShowRoute sends the GPS to the package. Once the pickup is gone, this blip is
        // removed and the apartment blip takes over the route.
        blip.ShowRoute = true;

            // Each guard is put into the relationship group hashed from "HATES_PLAYER", so all ten
            // act as one hostile group toward the player.
            int relationshipUE = Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");

            // Each guard has 250 health and wanders around the spot. The wander radii differ (20
            // to 65), so the guards spread out in rings instead of clustering on the package.
            Ped m1 = World.CreatePed("g_m_y_mexgoon_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); m1.Health = 250; m1.Weapons.Give(WeaponHash.PumpShotgunMk2, 9999, true, true); Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, m1, relationshipUE); m1.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 20f);
            Ped m2 = World.CreatePed("g_m_y_mexgoon_01", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); m2.Health = 250; m2.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true); Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, m2, relationshipUE); m2.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 20f);
            Ped m3 = World.CreatePed("g_m_y_mexgang_01", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); m3.Health = 250; m3.Weapons.Give(WeaponHash.MicroSMG, 9999, true, true); Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, m3, relationshipUE); m3.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40f);
            Ped m4 = World.CreatePed("g_m_y_mexgoon_03", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); m4.Health = 250; m4.Weapons.Give(WeaponHash.PumpShotgunMk2, 9999, true, true); Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, m4, relationshipUE); m4.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 50f);
            Ped m5 = World.CreatePed("g_m_y_mexgoon_01", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); m5.Health = 250; m5.Weapons.Give(WeaponHash.AssaultSMG, 9999, true, true); Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, m5, relationshipUE); m5.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60f);
            Ped m6 = World.CreatePed("g_m_y_mexgoon_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); m6.Health = 250; m6.Weapons.Give(WeaponHash.AssaultSMG, 9999, true, true); Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, m6, relationshipUE); m6.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 65f);
            Ped m7 = World.CreatePed("g_m_m_mexboss_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); m7.Health = 250; m7.Weapons.Give(WeaponHash.RevolverMk2, 9999, true, true); Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, m7, relationshipUE); m7.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60f);
            // m8, m9 and m10 share one model and one weapon and all wander within 40 units. They
            // differ only in which local holds them.
            Ped m8 = World.CreatePed("g_m_m_mexboss_01", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); m8.Health = 250; m8.Weapons.Give(WeaponHash.MarksmanRifleMk2, 9999, true, true); Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, m8, relationshipUE); m8.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40f);
            Ped m9 = World.CreatePed("g_m_m_mexboss_01", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); m9.Health = 250; m9.Weapons.Give(WeaponHash.MarksmanRifleMk2, 9999, true, true); Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, m9, relationshipUE); m9.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40f);
            Ped m10 = World.CreatePed("g_m_m_mexboss_01", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos)); m10.Health = 250; m10.Weapons.Give(WeaponHash.MarksmanRifleMk2, 9999, true, true); Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, m10, relationshipUE); m10.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40f);

            // Guard blips are small and short range, so they show only near the spot. Each one is
            // removed once its guard is dead, in every loop below.
            m1.AddBlip();
            // These settings are applied to the blip just added, so AddBlip must stay first in
            // each group. Otherwise CurrentBlip would not point at the guard's marker.
            m1.CurrentBlip.Color = BlipColor.Red;
            m1.CurrentBlip.Scale = 0.6f;
            m1.CurrentBlip.IsShortRange = true;

            m2.AddBlip();
            m2.CurrentBlip.Color = BlipColor.Red;
            m2.CurrentBlip.Scale = 0.6f;
            m2.CurrentBlip.IsShortRange = true;

            m3.AddBlip();
            m3.CurrentBlip.Color = BlipColor.Red;
            m3.CurrentBlip.Scale = 0.6f;
            m3.CurrentBlip.IsShortRange = true;

            m4.AddBlip();
            m4.CurrentBlip.Color = BlipColor.Red;
            m4.CurrentBlip.Scale = 0.6f;
            m4.CurrentBlip.IsShortRange = true;

            m5.AddBlip();
            m5.CurrentBlip.Color = BlipColor.Red;
            m5.CurrentBlip.Scale = 0.6f;
            m5.CurrentBlip.IsShortRange = true;

            m6.AddBlip();
            m6.CurrentBlip.Color = BlipColor.Red;
            m6.CurrentBlip.Scale = 0.6f;
            m6.CurrentBlip.IsShortRange = true;

            m7.AddBlip();
            m7.CurrentBlip.Color = BlipColor.Red;
            m7.CurrentBlip.Scale = 0.6f;
            m7.CurrentBlip.IsShortRange = true;

            m8.AddBlip();
            m8.CurrentBlip.Color = BlipColor.Red;
            m8.CurrentBlip.Scale = 0.6f;
            m8.CurrentBlip.IsShortRange = true;

            m9.AddBlip();
            m9.CurrentBlip.Color = BlipColor.Red;
            m9.CurrentBlip.Scale = 0.6f;
            m9.CurrentBlip.IsShortRange = true;

            m10.AddBlip();
            m10.CurrentBlip.Color = BlipColor.Red;
            m10.CurrentBlip.Scale = 0.6f;
            m10.CurrentBlip.IsShortRange = true;
            // After setup the script yields once for 5 ms, and then the polling loops start.
            Wait(5);
            // The black, black2 and black3 flags are what stop the nested loops. A break leaves
            // only the innermost loop, so every exit path clears the flags first. That way each
            // enclosing loop fails its own condition on its next check instead of starting again.
            black = true;
    // black2 and black3 start out false. black2 is set to true only after the package is taken,
    // just before the delivery loop.
    black2 = false; black3 = false;
            // The whole job runs inside this loop. When the pickup is collected or the player
            // dies, the nested loops end, and black is already false by the time this condition is
            // checked again.
            while (black)
            {
                // If the pickup reference is null, the else branch at the end ends the job at
                // once. No guard tracking or delivery phase runs in that case.
                if (pickup != null)
                {
                    // Picking up the package removes the pickup object, which ends this loop and
                    // moves the job to the delivery phase in the block below.
                    while (pickup.ObjectExists())
                    {

                        // Dead guards lose their blips as the phase goes on. Exists is checked
                        // first so that a blip removed in an earlier pass is not removed again,
                        // and each phase repeats this guarded pattern for all ten guards.
                        if (m1.IsDead)
                        {
                            if (m1.CurrentBlip.Exists())
                            {
                                m1.CurrentBlip.Remove();
                            }
                        }
                        if (m2.IsDead)
                        {
                            if (m2.CurrentBlip.Exists())
                            {
                                m2.CurrentBlip.Remove();
                            }
                        }
                        if (m3.IsDead)
                        {
                            if (m3.CurrentBlip.Exists())
                            {
                                m3.CurrentBlip.Remove();
                            }
                        }
                        if (m4.IsDead)
                        {
                            if (m4.CurrentBlip.Exists())
                            {
                                m4.CurrentBlip.Remove();
                            }
                        }
                        if (m5.IsDead)
                        {
                            if (m5.CurrentBlip.Exists())
                            {
                                m5.CurrentBlip.Remove();
                            }
                        }
                        if (m6.IsDead)
                        {
                            if (m6.CurrentBlip.Exists())
                            {
                                m6.CurrentBlip.Remove();
                            }
                        }
                        if (m7.IsDead)
                        {
                            if (m7.CurrentBlip.Exists())
                            {
                                m7.CurrentBlip.Remove();
                            }
                        }
                        if (m8.IsDead)
                        {
                            if (m8.CurrentBlip.Exists())
                            {
                                m8.CurrentBlip.Remove();
                            }
                        }
                        if (m9.IsDead)
                        {
                            if (m9.CurrentBlip.Exists())
                            {
                                m9.CurrentBlip.Remove();
                            }
                        }
                        if (m10.IsDead)
                        {
                            if (m10.CurrentBlip.Exists())
                            {
                                m10.CurrentBlip.Remove();
                            }
                        }

                        // Dying before the package is taken cancels the job. The music is stopped,
                        // all blips and the pickup are removed, progress is reset, and the area is
                        // cleared.
                        if (Game.Player.IsDead)
                        {
                            // The stop event is prepared and given 500 ms before it is triggered.
                            // Both events are then cancelled so neither stays queued after the job
                            // ends.
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "AHP1_STOP");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "AHP1_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "AHP1_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "AHP1_STOP");
                            // Every guard blip still present is removed here, dead or alive,
                            // because the job is ending. The check only skips blips that are
                            // already gone.
                            if (m1.CurrentBlip.Exists())
                            {
                                m1.CurrentBlip.Remove();
                            }
                            if (m2.CurrentBlip.Exists())
                            {
                                m2.CurrentBlip.Remove();
                            }
                            if (m3.CurrentBlip.Exists())
                            {
                                m3.CurrentBlip.Remove();
                            }
                            if (m4.CurrentBlip.Exists())
                            {
                                m4.CurrentBlip.Remove();
                            }
                            if (m5.CurrentBlip.Exists())
                            {
                                m5.CurrentBlip.Remove();
                            }
                            if (m6.CurrentBlip.Exists())
                            {
                                m6.CurrentBlip.Remove();
                            }
                            if (m7.CurrentBlip.Exists())
                            {
                                m7.CurrentBlip.Remove();
                            }
                            if (m8.CurrentBlip.Exists())
                            {
                                m8.CurrentBlip.Remove();
                            }
                            if (m9.CurrentBlip.Exists())
                            {
                                m9.CurrentBlip.Remove();
                            }
                            if (m10.CurrentBlip.Exists())
                            {
                                m10.CurrentBlip.Remove();
                            }
                            // The pickup is deleted here so that the enclosing ObjectExists loop
                            // also ends after this break.
                            if (pickup.ObjectExists())
                            {
                                pickup.Delete();
                            }
                            // Only the coke blip can exist in this phase. The apartment blip is
                            // created after the package is taken.
                            if (blip.Exists())
                            {
                                blip.Remove();
                            }
                            // Setting Globals.progress back to 0 is how every ending path, passed
                            // or failed, marks the job as no longer running.
                            Globals.progress = 0;
                            // All three flags are cleared together, so black stops the outer loop
                            // after the break, and no later code can reopen the delivery loops
                            // from stale flags.
                            black = false;
            black2 = false; black3 = false;
            // Peds are cleared within 65 units of the package spot, which takes in the guards as
            // they wander. Vehicles are cleared within 30, the same radius used at the start.
            var deleteNearby2 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 65);
                            for (int deli = 0; deli < deleteNearby2.Length; deli++)
                            {
                                deleteNearby2[deli].Delete();
                            }
                            var deletenearbycar2 = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30);
                            foreach (Vehicle deletecar in deletenearbycar2)
                            {
                                deletecar.Delete();
                            }
                            // After this break, control reaches the TickWhile and Wait at the end
                            // of the outer loop once more. Then black, now false, stops that loop.
                            break;
                        }
            // The subtitle lasts 5000 ms but is re-shown on every 5 ms pass, so it stays up for as
            // long as the package is there.
            UI.ShowSubtitle("Steal the ~g~coke.", 5000);
            // TickWhile is called once per pass together with Wait(5), here and in every other
            // loop of the method, so whatever it drives keeps running during each phase.
            TickWhile();
                        // Each pass yields for 5 ms so the game keeps running. Without a Wait,
                        // this script loop would block the game's frame.
                        Wait(5);

                        // When the pickup no longer exists, the package has been collected. The
                        // coke blip is swapped for the apartment blip at the fixed drop-off point.
                        if (pickup.ObjectExists() == false)
                        {
                            // Exists is checked before Remove because the coke blip may already
                            // have been removed. The same check is made on every other exit.
                            if (blip.Exists())
                            {
                                blip.Remove();
                            }
                            
                            
                            // endblip is local to this block. It can be replaced by a new blip in
                            // the not-wanted loop, and each later branch removes whichever blip it
                            // currently holds.
                            Blip endblip;
                            // The drop-off point (-56, -1508, 32) is repeated in the distance
                            // checks and in the blip re-creation below. Every copy must be changed
                            // together.
                            endblip = World.CreateBlip(new Vector3(-56f, -1508f, 32f));
                            endblip.Sprite = BlipSprite.Safehouse;
                            endblip.Color = BlipColor.Yellow;
                            endblip.Name = "Gerald's Apartment";
                            // The apartment blip takes over the GPS route as soon as the package
                            // is collected. The wanted loop can remove it again right away.
                            endblip.ShowRoute = true;

                            // black2 keeps the delivery phase running. It alternates between the
                            // wanted loop and the not-wanted loop until the player either delivers
                            // or dies.
                            black2 = true;
                            // black3 is set to false again here, and nothing in this method ever
                            // sets it to true.
                            black3 = false;

                            // Each pass runs four steps in order: a death check, a yield, the
                            // wanted loop for as long as the player is wanted, and then the
                            // not-wanted loop for as long as they are not. A pass ends only when
                            // the not-wanted loop stops, whether the player became wanted again or
                            // broke out.
                            while (black2)
                            {
                                // This death check catches a death that happens between the two
                                // inner loops. Like the other exits it stops the music, removes
                                // the blips, resets progress and clears the area. There is no
                                // pickup to delete, because it has already been collected.
                                if(Game.Player.IsDead)
                                {
                                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "AHP1_STOP");
                                    Wait(500);
                                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "AHP1_STOP");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "AHP1_START");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "AHP1_STOP");
                                    if (m1.CurrentBlip.Exists())
                                    {
                                        m1.CurrentBlip.Remove();
                                    }
                                    if (m2.CurrentBlip.Exists())
                                    {
                                        m2.CurrentBlip.Remove();
                                    }
                                    if (m3.CurrentBlip.Exists())
                                    {
                                        m3.CurrentBlip.Remove();
                                    }
                                    if (m4.CurrentBlip.Exists())
                                    {
                                        m4.CurrentBlip.Remove();
                                    }
                                    if (m5.CurrentBlip.Exists())
                                    {
                                        m5.CurrentBlip.Remove();
                                    }
                                    if (m6.CurrentBlip.Exists())
                                    {
                                        m6.CurrentBlip.Remove();
                                    }
                                    if (m7.CurrentBlip.Exists())
                                    {
                                        m7.CurrentBlip.Remove();
                                    }
                                    if (m8.CurrentBlip.Exists())
                                    {
                                        m8.CurrentBlip.Remove();
                                    }
                                    if (m9.CurrentBlip.Exists())
                                    {
                                        m9.CurrentBlip.Remove();
                                    }
                                    if (m10.CurrentBlip.Exists())
                                    {
                                        m10.CurrentBlip.Remove();
                                    }
                                    // endblip is removed only if it still exists. The wanted loop
                                    // may have removed it already.
                                    if (endblip.Exists())
                                    {
                                        endblip.Remove();
                                    }
                                    // This is the same reset as on the other death paths. progress
                                    // goes back to 0 before the flags are cleared.
                                    Globals.progress = 0;
                                    black = false;
                                    black2 = false; black3 = false;
                                    // The area cleared is still the package spot held in Globals,
                                    // not the drop-off. The guards are there, and the player's
                                    // current position is not used.
                                    var deleteNearby3 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 65);
                                    for (int deli = 0; deli < deleteNearby3.Length; deli++)
                                    {
                                        deleteNearby3[deli].Delete();
                                    }
                                    var deletenearbycar3 = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30);
                                    foreach (Vehicle deletecar in deletenearbycar3)
                                    {
                                        deletecar.Delete();
                                    }
                                    // This break leaves the black2 loop directly. The pickup is
                                    // gone, so the ObjectExists loop ends too, and black being
                                    // false then stops the outer loop.
                                    break;
                                }
                                TickWhile();
                                // This single yield per black2 pass matters when neither inner
                                // loop runs in that pass.
                                Wait(5);
                                // While the player has any wanted level, the apartment blip is
                                // hidden and the player is told to lose the cops. Delivery is only
                                // checked in the loop that runs once the wanted level is back to
                                // 0.
                                while (Game.Player.WantedLevel >= 1)
                                {
                                    // Guard blips are still pruned while the player is wanted,
                                    // because guards can die during the chase.
                                    if (m1.IsDead)
                                    {
                                        if (m1.CurrentBlip.Exists())
                                        {
                                            m1.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m2.IsDead)
                                    {
                                        if (m2.CurrentBlip.Exists())
                                        {
                                            m2.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m3.IsDead)
                                    {
                                        if (m3.CurrentBlip.Exists())
                                        {
                                            m3.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m4.IsDead)
                                    {
                                        if (m4.CurrentBlip.Exists())
                                        {
                                            m4.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m5.IsDead)
                                    {
                                        if (m5.CurrentBlip.Exists())
                                        {
                                            m5.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m6.IsDead)
                                    {
                                        if (m6.CurrentBlip.Exists())
                                        {
                                            m6.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m7.IsDead)
                                    {
                                        if (m7.CurrentBlip.Exists())
                                        {
                                            m7.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m8.IsDead)
                                    {
                                        if (m8.CurrentBlip.Exists())
                                        {
                                            m8.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m9.IsDead)
                                    {
                                        if (m9.CurrentBlip.Exists())
                                        {
                                            m9.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m10.IsDead)
                                    {
                                        if (m10.CurrentBlip.Exists())
                                        {
                                            m10.CurrentBlip.Remove();
                                        }
                                    }
                                    // A death while wanted also cancels the job. This path clears
                                    // the same blips, flags, progress and area as the other death
                                    // branches.
                                    if (Game.Player.IsDead)
                                    {
                                        // The music stops in the same order as on every other
                                        // exit: prepare, wait 500 ms, trigger, and then cancel
                                        // both events.
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "AHP1_STOP");
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "AHP1_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "AHP1_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "AHP1_STOP");
                                        if (m1.CurrentBlip.Exists())
                                        {
                                            m1.CurrentBlip.Remove();
                                        }
                                        if (m2.CurrentBlip.Exists())
                                        {
                                            m2.CurrentBlip.Remove();
                                        }
                                        if (m3.CurrentBlip.Exists())
                                        {
                                            m3.CurrentBlip.Remove();
                                        }
                                        if (m4.CurrentBlip.Exists())
                                        {
                                            m4.CurrentBlip.Remove();
                                        }
                                        if (m5.CurrentBlip.Exists())
                                        {
                                            m5.CurrentBlip.Remove();
                                        }
                                        if (m6.CurrentBlip.Exists())
                                        {
                                            m6.CurrentBlip.Remove();
                                        }
                                        if (m7.CurrentBlip.Exists())
                                        {
                                            m7.CurrentBlip.Remove();
                                        }
                                        if (m8.CurrentBlip.Exists())
                                        {
                                            m8.CurrentBlip.Remove();
                                        }
                                        if (m9.CurrentBlip.Exists())
                                        {
                                            m9.CurrentBlip.Remove();
                                        }
                                        if (m10.CurrentBlip.Exists())
                                        {
                                            m10.CurrentBlip.Remove();
                                        }
                                        if (endblip.Exists())
                                        {
                                            endblip.Remove();
                                        }

                                        // progress, the flags and the area are reset here exactly
                                        // as on the other death paths.
                                        Globals.progress = 0;
                                        black = false;
                                        black2 = false; black3 = false;
                                        var deleteNearby4 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 65);
                                        for (int deli = 0; deli < deleteNearby4.Length; deli++)
                                        {
                                            deleteNearby4[deli].Delete();
                                        }
                                        var deletenearbycar4 = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30);
                                        foreach (Vehicle deletecar in deletenearbycar4)
                                        {
                                            deletecar.Delete();
                                        }
                                        // The break leaves only the wanted loop. The cleared flags
                                        // stop the black2 loop when it next checks its condition.
                                        break;
                                    }
                                    // The apartment blip is removed on every wanted pass. It is
                                    // re-created in the not-wanted loop once the player is more
                                    // than 15 units from the drop-off.
                                    if (endblip.Exists())
                                    {
                                        endblip.Remove();
                                    }

                                    TickWhile();
                                    // The wanted loop yields 5 ms per pass, so losing the police
                                    // is checked about every frame.
                                    Wait(5);

                                    // The subtitle is re-shown on each pass, after the wait. It is
                                    // replaced by the delivery prompt once the player is no longer
                                    // wanted and is more than 15 units from the drop-off.
                                    UI.ShowSubtitle("Lose the Cops.", 5000);
                                }
                                // This loop runs only while the player has no wanted level.
                                // Gaining a wanted level drops control back to the wanted loop
                                // inside the enclosing black2 loop.
                                while (Game.Player.WantedLevel < 1)                                
                                {
                                    // The not-wanted loop prunes blips in the same way, so a guard
                                    // that dies at any stage loses its marker.
                                    if (m1.IsDead)
                                    {
                                        if (m1.CurrentBlip.Exists())
                                        {
                                            m1.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m2.IsDead)
                                    {
                                        if (m2.CurrentBlip.Exists())
                                        {
                                            m2.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m3.IsDead)
                                    {
                                        if (m3.CurrentBlip.Exists())
                                        {
                                            m3.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m4.IsDead)
                                    {
                                        if (m4.CurrentBlip.Exists())
                                        {
                                            m4.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m5.IsDead)
                                    {
                                        if (m5.CurrentBlip.Exists())
                                        {
                                            m5.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m6.IsDead)
                                    {
                                        if (m6.CurrentBlip.Exists())
                                        {
                                            m6.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m7.IsDead)
                                    {
                                        if (m7.CurrentBlip.Exists())
                                        {
                                            m7.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m8.IsDead)
                                    {
                                        if (m8.CurrentBlip.Exists())
                                        {
                                            m8.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m9.IsDead)
                                    {
                                        if (m9.CurrentBlip.Exists())
                                        {
                                            m9.CurrentBlip.Remove();
                                        }
                                    }
                                    if (m10.IsDead)
                                    {
                                        if (m10.CurrentBlip.Exists())
                                        {
                                            m10.CurrentBlip.Remove();
                                        }
                                    }

                                    // Delivery triggers within 10 units of the drop-off. The blip
                                    // and route only come back beyond 15 units, which leaves a 10
                                    // to 15 unit band where neither the blip nor the prompt is
                                    // shown again.
                                    if (Game.Player.Character.Position.DistanceTo(new Vector3(-56f, -1508f, 32f)) < 10)
                                    {
                                        // The music stop runs before the fade. The player is still
                                        // in control for the 500 ms wait inside this branch.
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "AHP1_STOP");
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "AHP1_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "AHP1_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "AHP1_STOP");
                                        // Guard blips are removed before the fade, so none of them
                                        // stays on the map through the cutscene.
                                        if (m1.CurrentBlip.Exists())
                                        {
                                            m1.CurrentBlip.Remove();
                                        }
                                        if (m2.CurrentBlip.Exists())
                                        {
                                            m2.CurrentBlip.Remove();
                                        }
                                        if (m3.CurrentBlip.Exists())
                                        {
                                            m3.CurrentBlip.Remove();
                                        }
                                        if (m4.CurrentBlip.Exists())
                                        {
                                            m4.CurrentBlip.Remove();
                                        }
                                        if (m5.CurrentBlip.Exists())
                                        {
                                            m5.CurrentBlip.Remove();
                                        }
                                        if (m6.CurrentBlip.Exists())
                                        {
                                            m6.CurrentBlip.Remove();
                                        }
                                        if (m7.CurrentBlip.Exists())
                                        {
                                            m7.CurrentBlip.Remove();
                                        }
                                        if (m8.CurrentBlip.Exists())
                                        {
                                            m8.CurrentBlip.Remove();
                                        }
                                        if (m9.CurrentBlip.Exists())
                                        {
                                            m9.CurrentBlip.Remove();
                                        }
                                        if (m10.CurrentBlip.Exists())
                                        {
                                            m10.CurrentBlip.Remove();
                                        }
                                        if (endblip.Exists())
                                        {
                                            // The apartment blip is removed as well, because
                                            // delivery ends the route.
                                            endblip.Remove();
                                        }

                                        // The screen fades out first, so the area cleanup and the
                                        // cutscene setup happen out of sight. The Wait(1000)
                                        // afterwards lets the fade finish.
                                        GTA.Game.FadeScreenOut(1000);
                                        // While the fade runs, peds within 65 units and vehicles
                                        // within 30 units of the package spot are removed. The
                                        // area around the drop-off is not cleared.
                                        var deleteNearby5 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 65);
                                        for (int deli = 0; deli < deleteNearby5.Length; deli++)
                                        {
                                            deleteNearby5[deli].Delete();
                                        }
                                        var deletenearbycar5 = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30);
                                        foreach (Vehicle deletecar in deletenearbycar5)
                                        {
                                            deletecar.Delete();
                                        }
                                        Wait(1000);

                                        // The player's model is requested and loaded before any
                                        // cutscene peds are made. The loop waits in 50 ms steps
                                        // until IsLoaded is true, with no limit beyond that.
                                        var modelHash = Game.Player.Character.Model;
                                        // The model is requested with a 10000 argument. The while
                                        // loop after it is what holds the script until IsLoaded
                                        // turns true.
                                        modelHash.Request(10000);
                                        while (!modelHash.IsLoaded) Wait(50);

                                        // The outfit is saved before the cutscene so it can be put
                                        // back after START_CUTSCENE by the setOutit calls below.
                                        saveOutfit(Game.Player.Character);

                                        // Three extra peds are created at the player's position
                                        // and made fully transparent (alpha 0). They fill the MP_2
                                        // to MP_4 slots of the cutscene without being seen
                                        // beforehand.
                                        cutscene1 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
                                        // All three helper peds share the numeric model and the
                                        // player's current position. They are stored in class
                                        // fields, not locals.
                                        cutscene2 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
                                        cutscene3 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
                                    
                                        Function.Call(Hash.SET_ENTITY_ALPHA, cutscene1, 0, false);
                                        Function.Call(Hash.SET_ENTITY_ALPHA, cutscene2, 0, false);
                                        // The alpha is set right after creation. The screen is
                                        // still faded out at this point, so the helpers are never
                                        // seen at full opacity.
                                        Function.Call(Hash.SET_ENTITY_ALPHA, cutscene3, 0, false);

                                        // cutsceneVariant is 1 to 4 because the upper bound is exclusive, so
                                        // one of the four cutscene variants is requested.
                                        int cutsceneVariant = new Random().Next(1, 5);
                                        // Each branch requests a different scene. The register and
                                        // start calls after them do not name a scene, so they act
                                        // on whichever one was requested here.
                                        if (cutsceneVariant == 1)
                                        {
                                            Function.Call(Hash.REQUEST_CUTSCENE, "mp_intro_mcs_10_a2");
                                        }
                                        if (cutsceneVariant == 2)
                                        {
                                            Function.Call(Hash.REQUEST_CUTSCENE, "mp_intro_mcs_10_a3");
                                        }
                                        if (cutsceneVariant == 3)
                                        {
                                            Function.Call(Hash.REQUEST_CUTSCENE, "mp_intro_mcs_10_a4");
                                        }
                                        if (cutsceneVariant == 4)
                                        {
                                            Function.Call(Hash.REQUEST_CUTSCENE, "mp_intro_mcs_10_a5");
                                        }
                                        // The 1500 ms wait gives the requested cutscene time to
                                        // load before entities are registered against it.
                                        Wait(1500);
                                        // Each hidden ped is bound to its cutscene handle, and the
                                        // player takes MP_1. All four are registered with the
                                        // player's model.
                                        Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene1, "MP_2", 0, Game.Player.Character.Model, 64);
                                        Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene2, "MP_3", 0, Game.Player.Character.Model, 64);
                                        Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene3, "MP_4", 0, Game.Player.Character.Model, 64);
                                        Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, Game.Player.Character, "MP_1", 0, Game.Player.Character.Model, 64);
                                        // There is a 250 ms gap between registering the entities
                                        // and starting the cutscene.
                                        Wait(250);
                                        // START_CUTSCENE is given flag 8, and the
                                        // IS_CUTSCENE_PLAYING check below passes the same value.
                                        Function.Call(Hash.START_CUTSCENE, 8);
                                        // The script waits 100 ms after the start before it
                                        // applies the outfit.
                                        Wait(100);
                                        // The saved outfit is applied after the cutscene starts,
                                        // so the player keeps their own clothes during the scene.
                                        setOutit(Game.Player.Character);
                                        setOutit(Game.Player.Character);
                                        // The fade-in comes after the outfit is applied, so the
                                        // scene becomes visible with the player's own clothes
                                        // already on.
                                        GTA.Game.FadeScreenIn(1000);
                                        // Script execution is held here in 50 ms steps until the
                                        // cutscene finishes. Only after that are the helper peds
                                        // deleted and the reward paid.
                                        while (Function.Call<bool>(Hash.IS_CUTSCENE_PLAYING, 8))
                                        {
                                            // The cutscene is checked every 50 ms. TickWhile is
                                            // not called in this loop, so whatever it drives waits
                                            // until the cutscene ends.
                                            Wait(50);
                                        }

                                        // The three helper peds are deleted after the cutscene so
                                        // they do not stay in the world.
                                        cutscene1.Delete();
                                        cutscene2.Delete();
                                        cutscene3.Delete();
                                        // A 1.5 second pause separates the end of the cutscene
                                        // from the pass sound and shard.
                                        Wait(1500);

                                        // The pay is 2500 to 9999, because Random.Next excludes
                                        // 10000. For example, a roll of 6400 shows "$6400" and
                                        // adds 6400 to the player's money.
                                        int pay = new Random().Next(2500, 10000);
                                        // The pay is drawn before the pass sound plays. The same
                                        // value is used in both the notification and the money
                                        // added, so the two always agree.
                                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);

                                        // The shard lasts 5000 ms but the script waits only 3000
                                        // ms, so the deposit notification appears while the shard
                                        // is still showing.
                                        BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                                        Wait(3000);
                                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);

                                        // The amount is built by string concatenation. For
                                        // example, pay = 2500 produces "Gerald deposited $2500 in
                                        // to your account." with colour codes around the amount.
                                        GTA.UI.Notify("~w~Gerald deposited ~g~$"+pay+ " ~w~in to your account." , false);
                                        // The money is added only on this delivery path, after the
                                        // cutscene and the pass shard. No death path pays
                                        // anything.
                                        Game.Player.Money += pay;
                                        // Clearing all flags and progress before the break ends
                                        // the black2 and black loops on their next check.
                                        black = false;
            // All three flags are cleared so that, after the break, the black2 loop fails its
            // check, the ObjectExists loop ends because the pickup is gone, and the outer loop
            // stops.
            black2 = false; black3 = false;
            Globals.progress = 0;
                                        // This break leaves the not-wanted loop. The chain of loop
                                        // exits described above then brings the method to its
                                        // return.
                                        break;
                                    }

                                    // Beyond 15 units, a missing apartment blip is re-created and
                                    // the delivery prompt is shown again. This restores the blip
                                    // that the wanted loop removed.
                                    if (Game.Player.Character.Position.DistanceTo(new Vector3(-56f, -1508f, 32f)) > 15)
                                    {
                                        // This branch runs on every pass while the player is more
                                        // than 15 units away. The Exists check keeps it from
                                        // stacking a new apartment blip each time.
                                        if (!endblip.Exists())
                                        {    
                                            endblip = World.CreateBlip(new Vector3(-56f, -1508f, 32f));
                                            endblip.Sprite = BlipSprite.Safehouse;
                                            endblip.Color = BlipColor.Yellow;
                                            endblip.Name = "Gerald's Apartment";
                                            endblip.ShowRoute = true;
                                        }
                                        // The delivery prompt shows only beyond 15 units. Inside
                                        // that distance nothing is re-shown, and the last subtitle
                                        // fades after its 5000 ms.
                                        GTA.UI.ShowSubtitle("Deliver the ~g~coke ~w~to ~y~Gerald's apartment.", 5000);
                                    }

                                    // Dying during delivery cancels the job the same way as the
                                    // other death branches: music stops, blips are removed,
                                    // progress is reset and the area is cleared.
                                    if (Game.Player.IsDead)
                                    {
                                        // A death without a wanted level reaches this branch. It
                                        // is the fourth copy of the death cleanup, so a change to
                                        // the cleanup steps has to be made in all four.
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "AHP1_STOP");
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "AHP1_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "AHP1_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "AHP1_STOP");
                                        if (m1.CurrentBlip.Exists())
                                        {
                                            m1.CurrentBlip.Remove();
                                        }
                                        if (m2.CurrentBlip.Exists())
                                        {
                                            m2.CurrentBlip.Remove();
                                        }
                                        if (m3.CurrentBlip.Exists())
                                        {
                                            m3.CurrentBlip.Remove();
                                        }
                                        if (m4.CurrentBlip.Exists())
                                        {
                                            m4.CurrentBlip.Remove();
                                        }
                                        if (m5.CurrentBlip.Exists())
                                        {
                                            m5.CurrentBlip.Remove();
                                        }
                                        if (m6.CurrentBlip.Exists())
                                        {
                                            m6.CurrentBlip.Remove();
                                        }
                                        if (m7.CurrentBlip.Exists())
                                        {
                                            m7.CurrentBlip.Remove();
                                        }
                                        if (m8.CurrentBlip.Exists())
                                        {
                                            m8.CurrentBlip.Remove();
                                        }
                                        if (m9.CurrentBlip.Exists())
                                        {
                                            m9.CurrentBlip.Remove();
                                        }
                                        if (m10.CurrentBlip.Exists())
                                        {
                                            m10.CurrentBlip.Remove();
                                        }
                                        if (endblip.Exists())
                                        {
                                            endblip.Remove();
                                        }
                                        // progress and the flags are reset before the area is
                                        // cleared, the same order used in the other death
                                        // branches.
                                        Globals.progress = 0;
                                        black = false;
                                        black2 = false; black3 = false;
                                        var deleteNearby6 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 65);
                                        for (int deli = 0; deli < deleteNearby6.Length; deli++)
                                        {
                                            deleteNearby6[deli].Delete();
                                        }
                                        var deletenearbycar6 = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30);
                                        foreach (Vehicle deletecar in deletenearbycar6)
                                        {
                                            deletecar.Delete();
                                        }
                                        // The break leaves the not-wanted loop. The cleared black2
                                        // then ends the delivery loop, and black being false ends
                                        // the outer loop.
                                        break;
                                    }
                                    TickWhile();
                                    // This pass yields for 5 ms and then checks the wanted level
                                    // again. If the player has become wanted, control returns to
                                    // the black2 loop and from there to the wanted loop.
                                    Wait(5);
                                }
                            }
                        }
                    }
                }
                else
                {
                    // This branch runs only when the pickup reference is null. The guards are
                    // already spawned, but only the coke blip is removed here.
                    if (blip.Exists())
                    {
                        blip.Remove();
                    }
                    // This exit resets only progress and black. black2 and black3 stay false from
                    // the start of the job, and the area is not cleared.
                    Globals.progress = 0;
                    black = false;
                }
                // A package taken before the loop starts leaves nothing to run above, so the
                // outer loop yields to the game on its own.
                TickWhile();
                // This yield also runs once more after each exit above, before black, now false,
                // stops the loop.
                Wait(5);
            }
        }
    }
}
