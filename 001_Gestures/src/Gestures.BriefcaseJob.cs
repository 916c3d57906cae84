/*
 * Runs one briefcase job from start to finish: it announces the job, picks one of 25 fixed spots,
 * clears that spot, places a case pickup with fifteen armed guards around it, and then polls in
 * nested loops until the case is delivered or the player dies. The chosen spot is kept in
 * Globals.xpos, ypos and zpos, so the spawns, the case blip and every later sweep centre on the
 * same point. The guards are held in the fields g1 to g15, and the stage flags black and black2
 * are fields too, so the nested loops and all their exit paths read and clear the same state. Each
 * waiting loop calls TickWhile and then yields with Script.Wait(5) on every pass. The delivery
 * check sits only in the loop that runs while the wanted level is zero, and the success path and
 * each death path remove the blips, sweep the spawn area and set Globals.progress back to 0.
 */
using GTA;
using GTA.Math;
using GTA.Native;
using NativeUI;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;

namespace Gestures
{
    public partial class Gestures : Script
    {


        //Challenges
        public void BriefcaseJob()
        {
            // Waits one second before the job is announced; every delay in this method is a
            // Script.Wait, which holds this method at that point while the game keeps running
            // frames.
            Script.Wait(1000);
            // Sound id -1 plays the frontend sound without keeping an id, so nothing later in the
            // method can stop it; it simply plays out.
            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
            // The banner stays up for 5000 ms, and the one-second waits that follow let the music
            // start and the map notice arrive while it is still on screen.
            BigMessageThread.MessageInstance.ShowSimpleShard("High Priority Case", "Steal the briefcase and deliver it to Lesters warehouse.", 5000);
            Script.Wait(1000);
            // The start cue is prepared here and triggered only after another one-second wait;
            // this same cue name is cancelled again on every exit path further down.
            Function.Call(Hash.PREPARE_MUSIC_EVENT, "ASS1_START");
            Script.Wait(1000);
            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "ASS1_START");
            // A second frontend sound, again with id -1, plays together with the text notice that
            // follows it.
            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
            // The notice is shown before the case blip exists; the blip only appears after the
            // spot is chosen, the 200 ms wait and the area clear below.
            UI.Notify("~b~Job: ~w~The briefcase has been marked on your map, steal it and deliver it to Lesters warehouse.");
            Random r = new Random();
            // Random.Next excludes its upper bound, so rand is 1 to 25, and each of those values
            // matches exactly one of the 25 blocks below, which means the Globals position is
            // always set before it is read.
            int rand = r.Next(1, 26);

            // Each block writes the shared Globals position, and all the spawn, sweep and blip
            // code below reads it back from there. For example, rand 3 places everything around
            // (-1154.818, -1568.869, 3.38). The checks are separate ifs rather than else-ifs, but
            // because rand holds a single value only one block runs.
            if (rand == 1)
            {
                Globals.xpos = -2247.189f;
                Globals.ypos = 272.0781f;
                Globals.zpos = 174.53f;
                Globals.heading = 175f;
            }
            if (rand == 2)
            {
                Globals.xpos = -2305.229f;
                Globals.ypos = 219.1966f;
                Globals.zpos = 166.58f;
                Globals.heading = 259f;
            }
            if (rand == 3)
            {
                Globals.xpos = -1154.818f;
                Globals.ypos = -1568.869f;
                Globals.zpos = 3.38f;
                Globals.heading = 230f;
            }
            if (rand == 4)
            {
                Globals.xpos = -734.9904f;
                Globals.ypos = -1453.672f;
                Globals.zpos = 4.00f;
                Globals.heading = 39f;
            }
            if (rand == 5)
            {
                Globals.xpos = 47.06145f;
                Globals.ypos = -2705.331f;
                Globals.zpos = 5.00f;
                Globals.heading = 39f;
            }
            if (rand == 6)
            {
                Globals.xpos = 1240.724f;
                Globals.ypos = -3010.072f;
                Globals.zpos = 8.29f;
                Globals.heading = 39f;
            }
            if (rand == 7)
            {
                Globals.xpos = 1365.249f;
                Globals.ypos = -2089.441f;
                Globals.zpos = 51.00f;
                Globals.heading = 39f;
            }
            if (rand == 8)
            {
                Globals.xpos = 1589.535f;
                Globals.ypos = -1707.867f;
                Globals.zpos = 87.13f;
                Globals.heading = 39f;
            }
            if (rand == 9)
            {
                Globals.xpos = 1733.442f;
                Globals.ypos = -1680.015f;
                Globals.zpos = 111.62f;
                Globals.heading = 39f;
            }
            if (rand == 10)
            {
                Globals.xpos = 510.6819f;
                Globals.ypos = 221.4913f;
                Globals.zpos = 103.71f;
                Globals.heading = 39f;
            }
            if (rand == 11)
            {
                Globals.xpos = 60.62368f;
                Globals.ypos = 158.32f;
                Globals.zpos = 103.69f;
                Globals.heading = 39f;
            }
            if (rand == 12)
            {
                Globals.xpos = -158.6711f;
                Globals.ypos = -242.3599f;
                Globals.zpos = 80.82f;
                Globals.heading = 39f;
            }
            if (rand == 13)
            {
                Globals.xpos = -1180.028f;
                Globals.ypos = 70.27121f;
                Globals.zpos = 55.00f;
                Globals.heading = 39f;
            }
            if (rand == 14)
            {
                Globals.xpos = -1807.939f;
                Globals.ypos = 422.9993f;
                Globals.zpos = 127.27f;
                Globals.heading = 39f;
            }
            if (rand == 15)
            {
                Globals.xpos = -1892.859f;
                Globals.ypos = 2081.464f;
                Globals.zpos = 140.00f;
                Globals.heading = 39f;
            }
            if (rand == 16)
            {
                Globals.xpos = -2081.472f;
                Globals.ypos = 2609.575f;
                // The literal 02.02f is just the float 2.02; a leading zero changes nothing in a
                // C# number.
                Globals.zpos = 02.02f;
                Globals.heading = 39f;
            }
            if (rand == 17)
            {
                Globals.xpos = 2298.43f;
                Globals.ypos = 1970.606f;
                Globals.zpos = 130.02f;
                Globals.heading = 39f;
            }
            if (rand == 18)
            {
                Globals.xpos = 2768.857f;
                Globals.ypos = 1517.706f;
                Globals.zpos = 29.77f;
                Globals.heading = 39f;
            }
            if (rand == 19)
            {
                Globals.xpos = 2356.409f;
                Globals.ypos = 3043.266f;
                Globals.zpos = 47.13f;
                Globals.heading = 39f;
            }
            if (rand == 20)
            {
                Globals.xpos = 1663.116f;
                Globals.ypos = 1.152237f;
                Globals.zpos = 172.77f;
                Globals.heading = 39f;
            }
            if (rand == 21)
            {
                Globals.xpos = 724.5651f;
                Globals.ypos = 1284.529f;
                Globals.zpos = 359.32f;
                Globals.heading = 175f;
            }
            if (rand == 22)
            {
                Globals.xpos = -162.7253f;
                Globals.ypos = 885.4684f;
                Globals.zpos = 236.12f;
                Globals.heading = 39f;
            }
            if (rand == 23)
            {
                Globals.xpos = -102.2345f;
                Globals.ypos = 6193.005f;
                Globals.zpos = 30.51f;
                Globals.heading = 39f;
            }
            if (rand == 24)
            {
                Globals.xpos = -465.1101f;
                Globals.ypos = -671.7656f;
                Globals.zpos = 10.77f;
                Globals.heading = 39f;
            }
            if (rand == 25)
            {
                Globals.xpos = -40.97155f;
                Globals.ypos = -1219.774f;
                Globals.zpos = 28.28f;
                Globals.heading = 39f;
            }


            // Clears the area around the chosen spot before anything is spawned, so ambient peds
            // and parked cars inside 30 m cannot block the pickup or fight the guards. Each exit
            // path sweeps the peds within 60 m of the same centre, the farthest the guards spawned
            // below are sent to wander, so it also removes them.
            Script.Wait(200);
            Ped[] nearbyPedsToDelete = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30f);
            // The loop walks the array returned once by GetNearbyPeds, so deleting a ped from the
            // world does not shift the indexes being visited.
            for (int i = 0; i < nearbyPedsToDelete.Length; i++)
            {
                nearbyPedsToDelete[i].Delete();
            }
            Vehicle[] nearbyVehiclestoDelete = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30f);
            // GetNearbyVehicles likewise returns an array, so deleting each vehicle inside the
            // foreach does not change the collection being enumerated.
            foreach (Vehicle veh in nearbyVehiclestoDelete)
            {
                veh.Delete();
            }
            // The pickup is raised 0.8 above the stored height while the case blip and guards use
            // the stored height itself; for rand 3 that puts the case at Z 4.18 against a stored
            // 3.38. The model is given by its numeric hash. The local briefcase is the value the
            // loops below test to tell whether the case is still in the world.
            Pickup briefcase = World.CreatePickup(PickupType.MoneyCaseMp, new Vector3(Globals.xpos, Globals.ypos, Globals.zpos + 0.8f), new Model(388143302), 1000);
            // The case blip sits on the stored point without the 0.8 lift; ShowRoute draws the map
            // route to it, and it is removed once the case is gone or on death.
            Blip briefcaseblip = World.CreateBlip(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));            
            briefcaseblip.Sprite = BlipSprite.Package;
            briefcaseblip.Color = BlipColor.Green;
            briefcaseblip.Name = "Briefcase";
            briefcaseblip.ShowRoute = true;
            // GET_HASH_KEY turns the group name into the hash that SET_PED_RELATIONSHIP_GROUP_HASH
            // takes; it is computed once here and the same value is given to all fifteen guards,
            // so they share one relationship group.
            int relationshipGroup = Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");
            // Every guard is created on the exact case point and then sent to wander within its
            // own radius around it, which spreads the group out over the frames that follow. Each
            // gets 250 health and a weapon with 9999 rounds, with the first true flag equipping it
            // at once.
            g1 = World.CreatePed("s_m_m_highsec_01", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g1.Health = 250;
            g1.Weapons.Give(WeaponHash.PumpShotgunMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g1, relationshipGroup);
            // g1 wanders within 20 m of the case; each later guard repeats this pattern with its
            // own model, weapon and radius around the same centre.
            g1.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 20f);
            g2 = World.CreatePed("s_m_m_highsec_01", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g2.Health = 250;
            g2.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g2, relationshipGroup);
            // g2 carries an assault rifle and wanders wider, within 35 m, so the guards cover
            // rings of different sizes around the pickup.
            g2.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 35f);
            g3 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g3.Health = 250;
            g3.Weapons.Give(WeaponHash.MicroSMG, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g3, relationshipGroup);
            g3.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30f);
            g4 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g4.Health = 250;
            g4.Weapons.Give(WeaponHash.PumpShotgunMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g4, relationshipGroup);
            g4.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40f);
            g5 = World.CreatePed("s_m_m_highsec_01", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g5.Health = 250;
            g5.Weapons.Give(WeaponHash.AssaultSMG, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g5, relationshipGroup);
            g5.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60f);
            g6 = World.CreatePed("s_m_m_highsec_01", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g6.Health = 250;
            g6.Weapons.Give(WeaponHash.AssaultSMG, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g6, relationshipGroup);
            g6.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 45f);
            g7 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g7.Health = 250;
            g7.Weapons.Give(WeaponHash.RevolverMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g7, relationshipGroup);
            g7.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 50f);
            g8 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g8.Health = 250;
            g8.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g8, relationshipGroup);
            g8.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40f);
            g9 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g9.Health = 250;
            g9.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g9, relationshipGroup);
            g9.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40f);
            g10 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g10.Health = 250;
            g10.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g10, relationshipGroup);
            g10.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 20f);
            g11 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g11.Health = 250;
            g11.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g11, relationshipGroup);
            // g11 has the smallest radius, 10 m, so it stays closest to the case while the others
            // range further out.
            g11.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 10f);
            g12 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g12.Health = 250;
            g12.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g12, relationshipGroup);
            g12.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40f);
            g13 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g13.Health = 250;
            g13.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g13, relationshipGroup);
            g13.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40f);
            g14 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g14.Health = 250;
            g14.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g14, relationshipGroup);
            g14.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 20f);
            g15 = World.CreatePed("s_m_m_highsec_02", new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            g15.Health = 250;
            g15.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g15, relationshipGroup);
            g15.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30f);
            // Guard blips are red and scaled down to 0.6, and IsShortRange keeps each one off the
            // radar unless the player is near it, so the guards appear only as the player closes
            // in. The blips are removed one by one as guards die and all together on any exit.
            g1.AddBlip();
            g1.CurrentBlip.Color = BlipColor.Red;
            g1.CurrentBlip.Scale = 0.6f;
            g1.CurrentBlip.IsShortRange = true;
            g2.AddBlip();
            g2.CurrentBlip.Color = BlipColor.Red;
            g2.CurrentBlip.Scale = 0.6f;
            g2.CurrentBlip.IsShortRange = true;
            g3.AddBlip();
            g3.CurrentBlip.Color = BlipColor.Red;
            g3.CurrentBlip.Scale = 0.6f;
            g3.CurrentBlip.IsShortRange = true;
            g4.AddBlip();
            g4.CurrentBlip.Color = BlipColor.Red;
            g4.CurrentBlip.Scale = 0.6f;
            g4.CurrentBlip.IsShortRange = true;
            g5.AddBlip();
            g5.CurrentBlip.Color = BlipColor.Red;
            g5.CurrentBlip.Scale = 0.6f;
            g5.CurrentBlip.IsShortRange = true;
            g6.AddBlip();
            g6.CurrentBlip.Color = BlipColor.Red;
            g6.CurrentBlip.Scale = 0.6f;
            g6.CurrentBlip.IsShortRange = true;
            g7.AddBlip();
            g7.CurrentBlip.Color = BlipColor.Red;
            g7.CurrentBlip.Scale = 0.6f;
            g7.CurrentBlip.IsShortRange = true;
            g8.AddBlip();
            g8.CurrentBlip.Color = BlipColor.Red;
            g8.CurrentBlip.Scale = 0.6f;
            g8.CurrentBlip.IsShortRange = true;
            g9.AddBlip();
            g9.CurrentBlip.Color = BlipColor.Red;
            g9.CurrentBlip.Scale = 0.6f;
            g9.CurrentBlip.IsShortRange = true;
            g10.AddBlip();
            g10.CurrentBlip.Color = BlipColor.Red;
            g10.CurrentBlip.Scale = 0.6f;
            g10.CurrentBlip.IsShortRange = true;
            g11.AddBlip();
            g11.CurrentBlip.Color = BlipColor.Red;
            g11.CurrentBlip.Scale = 0.6f;
            g11.CurrentBlip.IsShortRange = true;
            g12.AddBlip();
            g12.CurrentBlip.Color = BlipColor.Red;
            g12.CurrentBlip.Scale = 0.6f;
            g12.CurrentBlip.IsShortRange = true;
            g13.AddBlip();
            g13.CurrentBlip.Color = BlipColor.Red;
            g13.CurrentBlip.Scale = 0.6f;
            g13.CurrentBlip.IsShortRange = true;
            g14.AddBlip();
            g14.CurrentBlip.Color = BlipColor.Red;
            g14.CurrentBlip.Scale = 0.6f;
            g14.CurrentBlip.IsShortRange = true;
            g15.AddBlip();
            g15.CurrentBlip.Color = BlipColor.Red;
            g15.CurrentBlip.Scale = 0.6f;
            g15.CurrentBlip.IsShortRange = true;
            // A 5 ms yield after all the spawning and blip setup, before the stage flags are set
            // and polling begins.
            Script.Wait(5);
            // black keeps the outer loop alive and black2 the delivery stage; both are cleared
            // together on every exit, which is how a break out of an inner loop also ends the
            // enclosing loops when they next test their flag.
            black = true;
            black2 = false;
            black3 = false;
            // Outer polling loop; it ends only when black is false, which happens on the success
            // path and on each death path.
            while (black == true)
            {
                // The null and existence check guards the case loop below, which reads briefcase
                // again on every pass without a null check of its own.
                if (briefcase != null && briefcase.ObjectExists())
                {
                    // Stage one runs while the pickup object is still in the world; the code reads
                    // the object's disappearance as the case having been collected.
                    while (briefcase.ObjectExists())
                    {
                        // Each pass removes the blip of any guard that has died; the Exists check
                        // means Remove is called once per guard, since later passes find the blip
                        // already gone. The same fifteen-guard block is repeated in each waiting
                        // loop below so the map stays current in every stage.
                        if (g1.IsDead && g1.CurrentBlip.Exists())
                        {
                            g1.CurrentBlip.Remove();
                        }
                        if (g2.IsDead && g2.CurrentBlip.Exists())
                        {
                            g2.CurrentBlip.Remove();
                        }
                        if (g3.IsDead && g3.CurrentBlip.Exists())
                        {
                            g3.CurrentBlip.Remove();
                        }
                        if (g4.IsDead && g4.CurrentBlip.Exists())
                        {
                            g4.CurrentBlip.Remove();
                        }
                        if (g5.IsDead && g5.CurrentBlip.Exists())
                        {
                            g5.CurrentBlip.Remove();
                        }
                        if (g6.IsDead && g6.CurrentBlip.Exists())
                        {
                            g6.CurrentBlip.Remove();
                        }
                        if (g7.IsDead && g7.CurrentBlip.Exists())
                        {
                            g7.CurrentBlip.Remove();
                        }
                        if (g8.IsDead && g8.CurrentBlip.Exists())
                        {
                            g8.CurrentBlip.Remove();
                        }
                        if (g9.IsDead && g9.CurrentBlip.Exists())
                        {
                            g9.CurrentBlip.Remove();
                        }
                        if (g10.IsDead && g10.CurrentBlip.Exists())
                        {
                            g10.CurrentBlip.Remove();
                        }
                        if (g11.IsDead && g11.CurrentBlip.Exists())
                        {
                            g11.CurrentBlip.Remove();
                        }
                        if (g12.IsDead && g12.CurrentBlip.Exists())
                        {
                            g12.CurrentBlip.Remove();
                        }
                        if (g13.IsDead && g13.CurrentBlip.Exists())
                        {
                            g13.CurrentBlip.Remove();
                        }
                        if (g14.IsDead && g14.CurrentBlip.Exists())
                        {
                            g14.CurrentBlip.Remove();
                        }
                        if (g15.IsDead && g15.CurrentBlip.Exists())
                        {
                            g15.CurrentBlip.Remove();
                        }
                        // Death while the case is still on the ground: this path stops the music,
                        // removes every remaining blip, deletes the pickup and sweeps the spawn
                        // area before leaving.
                        if (Game.Player.IsDead == true)
                        {
                            //fail
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "JHP1B_STOP");
                            // Half a second passes between preparing the stop cue and triggering
                            // ASS1_STOP; then both ASS1 cues are cancelled. The same sequence
                            // appears on every exit path.
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "ASS1_STOP");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "ASS1_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "ASS1_STOP");
                            // Here every guard blip is removed whether or not its guard is dead,
                            // because the blips of living guards would otherwise remain on the map
                            // after the job has ended.
                            if (g1.CurrentBlip.Exists())
                            {
                                g1.CurrentBlip.Remove();
                            }
                            if (g2.CurrentBlip.Exists())
                            {
                                g2.CurrentBlip.Remove();
                            }
                            if (g3.CurrentBlip.Exists())
                            {
                                g3.CurrentBlip.Remove();
                            }
                            if (g4.CurrentBlip.Exists())
                            {
                                g4.CurrentBlip.Remove();
                            }
                            if (g5.CurrentBlip.Exists())
                            {
                                g5.CurrentBlip.Remove();
                            }
                            if (g6.CurrentBlip.Exists())
                            {
                                g6.CurrentBlip.Remove();
                            }
                            if (g7.CurrentBlip.Exists())
                            {
                                g7.CurrentBlip.Remove();
                            }
                            if (g8.CurrentBlip.Exists())
                            {
                                g8.CurrentBlip.Remove();
                            }
                            if (g9.CurrentBlip.Exists())
                            {
                                g9.CurrentBlip.Remove();
                            }
                            if (g10.CurrentBlip.Exists())
                            {
                                g10.CurrentBlip.Remove();
                            }
                            if (g11.CurrentBlip.Exists())
                            {
                                g11.CurrentBlip.Remove();
                            }
                            if (g12.CurrentBlip.Exists())
                            {
                                g12.CurrentBlip.Remove();
                            }
                            if (g13.CurrentBlip.Exists())
                            {
                                g13.CurrentBlip.Remove();
                            }
                            if (g14.CurrentBlip.Exists())
                            {
                                g14.CurrentBlip.Remove();
                            }
                            if (g15.CurrentBlip.Exists())
                            {
                                g15.CurrentBlip.Remove();
                            }
                            // On this path the pickup still exists, since the case loop only runs
                            // while it does; deleting it keeps it from being collected after the
                            // job is over.
                            if (briefcase.ObjectExists())
                            {
                                briefcase.Delete();
                            }
                            // The case blip is removed here as well, so no route to the old spot
                            // is left behind.
                            if (briefcaseblip.Exists())
                            {
                                briefcaseblip.Remove();
                            }
                            // Globals.progress is set to 0 here, as it is on the success path and
                            // on each of the other death paths.
                            Globals.progress = 0;
                            // Clearing black ends the outer loop at its next test; the break below
                            // leaves only the case loop, after which the outer loop runs TickWhile
                            // and one 5 ms wait more and then stops.
                            black = false;
                            black2 = false;
                            black3 = false;
                            Ped[] nearbyPedsToDelete2 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60f);
                            for (int i = 0; i < nearbyPedsToDelete2.Length; i++)
                            {
                                nearbyPedsToDelete2[i].Delete();
                            }
                            // Vehicles are swept within 30 m, the same radius as the clear before
                            // spawning, while peds use the wider 60 m radius.
                            Vehicle[] nearbyVehiclestoDelete2 = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30f);
                            foreach (Vehicle veh in nearbyVehiclestoDelete2)
                            {
                                veh.Delete();
                            }
                            break;
                        }
                        // The subtitle is re-sent on every pass with a 5000 ms duration, so it
                        // stays up for as long as this loop keeps running.
                        UI.ShowSubtitle("Steal the ~g~briefcase.", 5000);
                            // TickWhile runs on every pass of each waiting loop, just before the 5
                            // ms yield that hands control back to the game for a frame.
                            TickWhile();
                            Script.Wait(5);
                        // Checked after the yield: when the pickup object has gone, the delivery
                        // stage starts inside this same pass, and once it finishes the case loop
                        // ends because its condition is then false.
                        if (!briefcase.ObjectExists())
                        {
                            // The case blip is no longer needed once the case has been taken, so
                            // it is removed before the warehouse blip is made.
                            if (briefcaseblip.Exists())
                            {
                                briefcaseblip.Remove();
                            }
                            // The warehouse point (1130, -1302, 34) is written out wherever it is
                            // used: this blip, the recreated blip, the 3 m delivery check and the
                            // 40 m marker check, so all four must be changed together.
                            Blip stocksawardblip = World.CreateBlip(new Vector3(1130f, -1302f, 34f));
                            stocksawardblip.Sprite = BlipSprite.Lester;
                            stocksawardblip.Color = BlipColor.Yellow;
                            stocksawardblip.Name = "Lester's Warehouse";
                            stocksawardblip.ShowRoute = true;
                            // black2 starts the delivery stage; it is cleared only on delivery and
                            // on death.
                            black2 = true;
                            black3 = false;
                            // Each pass checks for death, yields, then runs the wanted loop
                            // followed by the clean loop; when a wanted level appears again the
                            // clean loop ends and the next pass returns to the wanted loop.
                            while (black2 == true)
                            {
                                // Death after the case was taken: the pickup and the case blip are
                                // already gone, so only the guard blips and the warehouse blip are
                                // removed before the sweep.
                                if (Game.Player.IsDead == true)
                                {
                                    //fail
                                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "JHP1B_STOP");
                                    Wait(500);
                                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "ASS1_STOP");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "ASS1_START");
                                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "ASS1_STOP");
                                    if (g1.CurrentBlip.Exists())
                                    {
                                        g1.CurrentBlip.Remove();
                                    }
                                    if (g2.CurrentBlip.Exists())
                                    {
                                        g2.CurrentBlip.Remove();
                                    }
                                    if (g3.CurrentBlip.Exists())
                                    {
                                        g3.CurrentBlip.Remove();
                                    }
                                    if (g4.CurrentBlip.Exists())
                                    {
                                        g4.CurrentBlip.Remove();
                                    }
                                    if (g5.CurrentBlip.Exists())
                                    {
                                        g5.CurrentBlip.Remove();
                                    }
                                    if (g6.CurrentBlip.Exists())
                                    {
                                        g6.CurrentBlip.Remove();
                                    }
                                    if (g7.CurrentBlip.Exists())
                                    {
                                        g7.CurrentBlip.Remove();
                                    }
                                    if (g8.CurrentBlip.Exists())
                                    {
                                        g8.CurrentBlip.Remove();
                                    }
                                    if (g9.CurrentBlip.Exists())
                                    {
                                        g9.CurrentBlip.Remove();
                                    }
                                    if (g10.CurrentBlip.Exists())
                                    {
                                        g10.CurrentBlip.Remove();
                                    }
                                    if (g11.CurrentBlip.Exists())
                                    {
                                        g11.CurrentBlip.Remove();
                                    }
                                    if (g12.CurrentBlip.Exists())
                                    {
                                        g12.CurrentBlip.Remove();
                                    }
                                    if (g13.CurrentBlip.Exists())
                                    {
                                        g13.CurrentBlip.Remove();
                                    }
                                    if (g14.CurrentBlip.Exists())
                                    {
                                        g14.CurrentBlip.Remove();
                                    }
                                    if (g15.CurrentBlip.Exists())
                                    {
                                        g15.CurrentBlip.Remove();
                                    }
                                    if (stocksawardblip.Exists())
                                    {
                                        stocksawardblip.Remove();
                                    }
                                    Globals.progress = 0;
                                    black = false;
                                    black2 = false;
                                    black3 = false;
                                    Ped[] nearbyPedsToDelete2 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60f);
                                    for (int i = 0; i < nearbyPedsToDelete2.Length; i++)
                                    {
                                        nearbyPedsToDelete2[i].Delete();
                                    }
                                    Vehicle[] nearbyVehiclestoDelete2 = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30f);
                                    foreach (Vehicle veh in nearbyVehiclestoDelete2)
                                    {
                                        veh.Delete();
                                    }
                                    // This break leaves the delivery loop; the pickup is already
                                    // gone, so the case loop ends too, and black being false then
                                    // ends the outer loop.
                                    break;
                                }
                                TickWhile();
                                Script.Wait(5);
                                // While the player has any wanted level, delivery cannot complete:
                                // this loop only updates guard blips, checks for death and hides
                                // the warehouse blip. A wanted level of 2, for example, keeps it
                                // running until the level drops to 0.
                                while (Game.Player.WantedLevel >= 1)
                                {
                                    if (g1.IsDead && g1.CurrentBlip.Exists())
                                    {
                                        g1.CurrentBlip.Remove();
                                    }
                                    if (g2.IsDead && g2.CurrentBlip.Exists())
                                    {
                                        g2.CurrentBlip.Remove();
                                    }
                                    if (g3.IsDead && g3.CurrentBlip.Exists())
                                    {
                                        g3.CurrentBlip.Remove();
                                    }
                                    if (g4.IsDead && g4.CurrentBlip.Exists())
                                    {
                                        g4.CurrentBlip.Remove();
                                    }
                                    if (g5.IsDead && g5.CurrentBlip.Exists())
                                    {
                                        g5.CurrentBlip.Remove();
                                    }
                                    if (g6.IsDead && g6.CurrentBlip.Exists())
                                    {
                                        g6.CurrentBlip.Remove();
                                    }
                                    if (g7.IsDead && g7.CurrentBlip.Exists())
                                    {
                                        g7.CurrentBlip.Remove();
                                    }
                                    if (g8.IsDead && g8.CurrentBlip.Exists())
                                    {
                                        g8.CurrentBlip.Remove();
                                    }
                                    if (g9.IsDead && g9.CurrentBlip.Exists())
                                    {
                                        g9.CurrentBlip.Remove();
                                    }
                                    if (g10.IsDead && g10.CurrentBlip.Exists())
                                    {
                                        g10.CurrentBlip.Remove();
                                    }
                                    if (g11.IsDead && g11.CurrentBlip.Exists())
                                    {
                                        g11.CurrentBlip.Remove();
                                    }
                                    if (g12.IsDead && g12.CurrentBlip.Exists())
                                    {
                                        g12.CurrentBlip.Remove();
                                    }
                                    if (g13.IsDead && g13.CurrentBlip.Exists())
                                    {
                                        g13.CurrentBlip.Remove();
                                    }
                                    if (g14.IsDead && g14.CurrentBlip.Exists())
                                    {
                                        g14.CurrentBlip.Remove();
                                    }
                                    if (g15.IsDead && g15.CurrentBlip.Exists())
                                    {
                                        g15.CurrentBlip.Remove();
                                    }
                                    // The break here leaves only the wanted loop; the cleared
                                    // flags stop the delivery loop and the outer loop when they
                                    // next test them.
                                    if (Game.Player.IsDead == true)
                                    {
                                        //fail
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "JHP1B_STOP");
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "ASS1_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "ASS1_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "ASS1_STOP");
                                        if (g1.CurrentBlip.Exists())
                                        {
                                            g1.CurrentBlip.Remove();
                                        }
                                        if (g2.CurrentBlip.Exists())
                                        {
                                            g2.CurrentBlip.Remove();
                                        }
                                        if (g3.CurrentBlip.Exists())
                                        {
                                            g3.CurrentBlip.Remove();
                                        }
                                        if (g4.CurrentBlip.Exists())
                                        {
                                            g4.CurrentBlip.Remove();
                                        }
                                        if (g5.CurrentBlip.Exists())
                                        {
                                            g5.CurrentBlip.Remove();
                                        }
                                        if (g6.CurrentBlip.Exists())
                                        {
                                            g6.CurrentBlip.Remove();
                                        }
                                        if (g7.CurrentBlip.Exists())
                                        {
                                            g7.CurrentBlip.Remove();
                                        }
                                        if (g8.CurrentBlip.Exists())
                                        {
                                            g8.CurrentBlip.Remove();
                                        }
                                        if (g9.CurrentBlip.Exists())
                                        {
                                            g9.CurrentBlip.Remove();
                                        }
                                        if (g10.CurrentBlip.Exists())
                                        {
                                            g10.CurrentBlip.Remove();
                                        }
                                        if (g11.CurrentBlip.Exists())
                                        {
                                            g11.CurrentBlip.Remove();
                                        }
                                        if (g12.CurrentBlip.Exists())
                                        {
                                            g12.CurrentBlip.Remove();
                                        }
                                        if (g13.CurrentBlip.Exists())
                                        {
                                            g13.CurrentBlip.Remove();
                                        }
                                        if (g14.CurrentBlip.Exists())
                                        {
                                            g14.CurrentBlip.Remove();
                                        }
                                        if (g15.CurrentBlip.Exists())
                                        {
                                            g15.CurrentBlip.Remove();
                                        }
                                        if (stocksawardblip.Exists())
                                        {
                                            stocksawardblip.Remove();
                                        }
                                        Globals.progress = 0;
                                        black = false;
                                        black2 = false;
                                        black3 = false;
                                        Ped[] nearbyPedsToDelete2 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60f);
                                        for (int i = 0; i < nearbyPedsToDelete2.Length; i++)
                                        {
                                            nearbyPedsToDelete2[i].Delete();
                                        }
                                        Vehicle[] nearbyVehiclestoDelete2 = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30f);
                                        foreach (Vehicle veh in nearbyVehiclestoDelete2)
                                        {
                                            veh.Delete();
                                        }
                                        break;
                                    }
                                    // The warehouse blip and its route are removed while the
                                    // player is wanted; the clean loop creates a new one once the
                                    // player is more than 3 m from the point.
                                    if (stocksawardblip.Exists())
                                    {
                                        stocksawardblip.Remove();
                                    }
                                    TickWhile();
                                    Script.Wait(5);
                                    // Re-sent each pass with 5000 ms, like the other stage
                                    // subtitles, so it stays on screen while the wanted level
                                    // lasts.
                                    UI.ShowSubtitle(($"Lose the Cops."), 5000);
                                }
                                // Runs while the wanted level is 0 and holds the delivery check; a
                                // new wanted level ends it and sends the delivery loop back
                                // through the wanted loop.
                                while (Game.Player.WantedLevel < 1)
                                {
                                    if (g1.IsDead && g1.CurrentBlip.Exists())
                                    {
                                        g1.CurrentBlip.Remove();
                                    }
                                    if (g2.IsDead && g2.CurrentBlip.Exists())
                                    {
                                        g2.CurrentBlip.Remove();
                                    }
                                    if (g3.IsDead && g3.CurrentBlip.Exists())
                                    {
                                        g3.CurrentBlip.Remove();
                                    }
                                    if (g4.IsDead && g4.CurrentBlip.Exists())
                                    {
                                        g4.CurrentBlip.Remove();
                                    }
                                    if (g5.IsDead && g5.CurrentBlip.Exists())
                                    {
                                        g5.CurrentBlip.Remove();
                                    }
                                    if (g6.IsDead && g6.CurrentBlip.Exists())
                                    {
                                        g6.CurrentBlip.Remove();
                                    }
                                    if (g7.IsDead && g7.CurrentBlip.Exists())
                                    {
                                        g7.CurrentBlip.Remove();
                                    }
                                    if (g8.IsDead && g8.CurrentBlip.Exists())
                                    {
                                        g8.CurrentBlip.Remove();
                                    }
                                    if (g9.IsDead && g9.CurrentBlip.Exists())
                                    {
                                        g9.CurrentBlip.Remove();
                                    }
                                    if (g10.IsDead && g10.CurrentBlip.Exists())
                                    {
                                        g10.CurrentBlip.Remove();
                                    }
                                    if (g11.IsDead && g11.CurrentBlip.Exists())
                                    {
                                        g11.CurrentBlip.Remove();
                                    }
                                    if (g12.IsDead && g12.CurrentBlip.Exists())
                                    {
                                        g12.CurrentBlip.Remove();
                                    }
                                    if (g13.IsDead && g13.CurrentBlip.Exists())
                                    {
                                        g13.CurrentBlip.Remove();
                                    }
                                    if (g14.IsDead && g14.CurrentBlip.Exists())
                                    {
                                        g14.CurrentBlip.Remove();
                                    }
                                    if (g15.IsDead && g15.CurrentBlip.Exists())
                                    {
                                        g15.CurrentBlip.Remove();
                                    }
                                    // DistanceTo is the straight-line distance in three dimensions
                                    // to (1130, -1302, 34), so height counts. A player at (1131,
                                    // -1302, 35.5) is about 1.8 away and the job completes; at
                                    // (1134, -1302, 34) the distance is 4 and it does not.
                                    if (Game.Player.Character.Position.DistanceTo(new Vector3(1130f, -1302f, 34f)) < 3)
                                    {
                                        // On success every guard blip is removed, including those
                                        // of guards still alive, before the music stops.
                                        if (g1.CurrentBlip.Exists())
                                        {
                                            g1.CurrentBlip.Remove();
                                        }
                                        if (g2.CurrentBlip.Exists())
                                        {
                                            g2.CurrentBlip.Remove();
                                        }
                                        if (g3.CurrentBlip.Exists())
                                        {
                                            g3.CurrentBlip.Remove();
                                        }
                                        if (g4.CurrentBlip.Exists())
                                        {
                                            g4.CurrentBlip.Remove();
                                        }
                                        if (g5.CurrentBlip.Exists())
                                        {
                                            g5.CurrentBlip.Remove();
                                        }
                                        if (g6.CurrentBlip.Exists())
                                        {
                                            g6.CurrentBlip.Remove();
                                        }
                                        if (g7.CurrentBlip.Exists())
                                        {
                                            g7.CurrentBlip.Remove();
                                        }
                                        if (g8.CurrentBlip.Exists())
                                        {
                                            g8.CurrentBlip.Remove();
                                        }
                                        if (g9.CurrentBlip.Exists())
                                        {
                                            g9.CurrentBlip.Remove();
                                        }
                                        if (g10.CurrentBlip.Exists())
                                        {
                                            g10.CurrentBlip.Remove();
                                        }
                                        if (g11.CurrentBlip.Exists())
                                        {
                                            g11.CurrentBlip.Remove();
                                        }
                                        if (g12.CurrentBlip.Exists())
                                        {
                                            g12.CurrentBlip.Remove();
                                        }
                                        if (g13.CurrentBlip.Exists())
                                        {
                                            g13.CurrentBlip.Remove();
                                        }
                                        if (g14.CurrentBlip.Exists())
                                        {
                                            g14.CurrentBlip.Remove();
                                        }
                                        if (g15.CurrentBlip.Exists())
                                        {
                                            g15.CurrentBlip.Remove();
                                        }
                                        //award
                                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "JHP1B_STOP");
                                        // Same music stop sequence as the death paths: prepare,
                                        // wait 500 ms, trigger the stop, then cancel both cues.
                                        Wait(500);
                                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "ASS1_STOP");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "ASS1_START");
                                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "ASS1_STOP");
                                        // The warehouse blip is removed before the fade so nothing
                                        // of the job stays on the map afterwards.
                                        if (stocksawardblip.Exists())
                                        {
                                            stocksawardblip.Remove();
                                        }
                                        // The fade-out begins the success sequence; the sweep and
                                        // a 1500 ms wait follow, then the fade-in, and each 1500
                                        // ms wait is longer than the 1000 ms fade before it.
                                        Game.FadeScreenOut(1000);
                                        // The sweep is centred on the case spawn point, not on the
                                        // warehouse, so it clears the guards and any cars left
                                        // there. The player is at the warehouse at this moment,
                                        // well outside the 60 m radius of any shown spawn point.
                                        Ped[] nearbyPedsToDelete2 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60f);
                                        for (int i = 0; i < nearbyPedsToDelete2.Length; i++)
                                        {
                                            nearbyPedsToDelete2[i].Delete();
                                        }
                                        Vehicle[] nearbyVehiclestoDelete2 = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30f);
                                        foreach (Vehicle veh in nearbyVehiclestoDelete2)
                                        {
                                            veh.Delete();
                                        }
                                        Script.Wait(1500);
                                        Game.FadeScreenIn(1000);
                                        Script.Wait(1500);
                                        // Random.Next(2500, 10000) excludes the upper bound, so
                                        // the reward is 2500 to 9999; the same value is shown in
                                        // the notice and added to Game.Player.Money.
                                        int reward = new Random().Next(2500, 10000);
                                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                                        // The pass banner is shown for 5000 ms; the 3000 ms wait
                                        // after it brings the reward notice and sound in while the
                                        // banner is still up.
                                        BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                                        Script.Wait(3000);
                                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                        UI.Notify("~b~Job: ~w~Job complete. $" + reward + " has been deposited in to your bank account.");
                                        Game.Player.Money += reward;
                                        // Flags and progress are cleared; the break leaves the
                                        // clean loop, the delivery loop stops on black2, the case
                                        // loop ends because the pickup is gone, and the outer loop
                                        // stops on black, so the method returns.
                                        black = false;
                                        black2 = false;
                                        black3 = false;
                                        Globals.progress = 0;
                                        break;
                                    }
                                    else
                                    {
                                        // Inside 40 m of the warehouse a ground marker is drawn to
                                        // show the exact drop point.
                                        if (Game.Player.Character.Position.DistanceTo(new Vector3(1130f, -1302f, 34f)) < 40)
                                        {
                                            Vector3 markerPos;
                                            // Player height minus HeightAboveGround gives the
                                            // ground under the player; a player at Z 35.9 standing
                                            // 1.0 above ground puts the marker at Z 34.9, so the
                                            // marker follows that ground height rather than the
                                            // fixed Z of 34.
                                            Vector3 groundPos = Game.Player.Character.Position;
                                            groundPos.Z = Game.Player.Character.Position.Z - Game.Player.Character.HeightAboveGround;
                                            // markerPos is a struct, so assigning all three fields
                                            // before it is read satisfies definite assignment.
                                            markerPos.X = 1130f; markerPos.Y = -1302f; markerPos.Z = groundPos.Z;
                                            // A marker from DrawMarker lasts one frame only, so it
                                            // is drawn again on every pass while the player is
                                            // within 40 m; it is a yellow vertical cylinder at 0.5
                                            // scale with zero direction and rotation.
                                            World.DrawMarker(MarkerType.VerticalCylinder, markerPos, new Vector3(0, 0, 0), new Vector3(0, 0, 0), new Vector3(0.5f, 0.5f, 0.5f), System.Drawing.Color.Yellow);
                                        }
                                        // Beyond 3 m the warehouse blip is recreated if the wanted
                                        // loop removed it, and the delivery subtitle is re-sent;
                                        // between 3 m and 40 m the marker and this both run on the
                                        // same pass.
                                        if (Game.Player.Character.Position.DistanceTo(new Vector3(1130f, -1302f, 34f)) > 3)
                                        {
                                            if (!stocksawardblip.Exists())
                                            {
                                                stocksawardblip = World.CreateBlip(new Vector3(1130f, -1302f, 34f));
                                                stocksawardblip.Sprite = BlipSprite.Lester;
                                                stocksawardblip.Color = BlipColor.Yellow;
                                                stocksawardblip.Name = "Lester's Warehouse";
                                                stocksawardblip.ShowRoute = true;
                                            }
                                            UI.ShowSubtitle($"Deliver the ~g~briefcase ~w~to ~y~Lester's Warehouse.", 5000);
                                        }
                                        // Death in the clean loop runs the same cleanup as the
                                        // other delivery-stage death paths before leaving.
                                        if (Game.Player.IsDead == true)
                                        {
                                            //fail
                                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "JHP1B_STOP");
                                            Wait(500);
                                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "ASS1_STOP");
                                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "ASS1_START");
                                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "ASS1_STOP");
                                            if (g1.CurrentBlip.Exists())
                                            {
                                                g1.CurrentBlip.Remove();
                                            }
                                            if (g2.CurrentBlip.Exists())
                                            {
                                                g2.CurrentBlip.Remove();
                                            }
                                            if (g3.CurrentBlip.Exists())
                                            {
                                                g3.CurrentBlip.Remove();
                                            }
                                            if (g4.CurrentBlip.Exists())
                                            {
                                                g4.CurrentBlip.Remove();
                                            }
                                            if (g5.CurrentBlip.Exists())
                                            {
                                                g5.CurrentBlip.Remove();
                                            }
                                            if (g6.CurrentBlip.Exists())
                                            {
                                                g6.CurrentBlip.Remove();
                                            }
                                            if (g7.CurrentBlip.Exists())
                                            {
                                                g7.CurrentBlip.Remove();
                                            }
                                            if (g8.CurrentBlip.Exists())
                                            {
                                                g8.CurrentBlip.Remove();
                                            }
                                            if (g9.CurrentBlip.Exists())
                                            {
                                                g9.CurrentBlip.Remove();
                                            }
                                            if (g10.CurrentBlip.Exists())
                                            {
                                                g10.CurrentBlip.Remove();
                                            }
                                            if (g11.CurrentBlip.Exists())
                                            {
                                                g11.CurrentBlip.Remove();
                                            }
                                            if (g12.CurrentBlip.Exists())
                                            {
                                                g12.CurrentBlip.Remove();
                                            }
                                            if (g13.CurrentBlip.Exists())
                                            {
                                                g13.CurrentBlip.Remove();
                                            }
                                            if (g14.CurrentBlip.Exists())
                                            {
                                                g14.CurrentBlip.Remove();
                                            }
                                            if (g15.CurrentBlip.Exists())
                                            {
                                                g15.CurrentBlip.Remove();
                                            }
                                            if (stocksawardblip.Exists())
                                            {
                                                stocksawardblip.Remove();
                                            }
                                            Globals.progress = 0;
                                            black = false;
                                            black2 = false;
                                            black3 = false;
                                            Ped[] nearbyPedsToDelete2 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60f);
                                            for (int i = 0; i < nearbyPedsToDelete2.Length; i++)
                                            {
                                                nearbyPedsToDelete2[i].Delete();
                                            }
                                            Vehicle[] nearbyVehiclestoDelete2 = World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30f);
                                            foreach (Vehicle veh in nearbyVehiclestoDelete2)
                                            {
                                                veh.Delete();
                                            }
                                            // This break leaves only the clean loop; black2 and
                                            // black being false then end the delivery loop and the
                                            // outer loop.
                                            break;
                                        }
                                        // Same per-pass TickWhile and 5 ms yield as the other
                                        // waiting loops, keeping the marker and distance checks
                                        // running once per frame.
                                        TickWhile();
                                        Script.Wait(5);
                                    }
                                }
                            }
                        }
                    }
                }
                // A case taken or gone before the loop starts leaves nothing to run above, so
                // the outer loop yields to the game on its own.
                TickWhile();
                Script.Wait(5);
            }
        }
    }
}
