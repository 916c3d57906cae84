/*
 * Runs a heist mission with several stages as one blocking method that hands control back to the
 * game through Script.Wait(5) and TickWhile on each loop pass. The player steals a van and leaves
 * it at a fixed drop-off. The player then takes a bag from guarded sites at Grapeseed and Lago
 * Zancudo and carries each back to that van. Next the player changes outfit, collects two spawned
 * crew members and drives to Paleto Bay Bank for a short hostage and alarm scene. The stages share
 * the flags black and black2, the crew and outfit fields, Alarm_Sound2 and the Globals values. A
 * failure clears the flags, and the nested loops then end.
 */
using GTA;
using GTA.Math;
using GTA.Native;
using System.Collections.Generic;
using System.Drawing;
using NAudio.Wave;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Takes no input and returns nothing. Its effects go to the world, the notification feed,
        /// the subtitle line and class fields. The call does not come back until the mission ends,
        /// either by the return after the bank scene or by the flags ending the loops after a
        /// failure. Each stage is nested inside the loop of the one before it. So locals made
        /// early, such as the van, the guards and the blips, stay in scope for the cleanup code of
        /// every later stage.
        /// </summary>
        public void PaletoBay()
        {
            // Plays the award sound and posts the first briefing. The first argument is -1 rather
            // than an ID from GET_SOUND_ID, so nothing later holds a handle to this sound. The
            // bank alarm further down takes a real ID, and it is stopped and released through that
            // ID. The same sound and notification pair opens each later stage and precedes each
            // vehicle-destroyed failure message.
            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
            GTA.UI.Notify("~b~Heist: ~w~For this heist we're first going to need to source a getaway vehicle. The location has been marked on your map.", false);
            // The van's spawn point is written to shared Globals fields first. The ped clearing,
            // the vehicle clearing and CreateVehicle below all read it back from there, so the
            // three uses agree on one point. Changing the spawn means changing these three values,
            // not the calls below.
            Globals.xpos = -3176;
            Globals.ypos = 1296;
            Globals.zpos = 14;
            // The heading of 248 degrees is held in Globals with the position. It is applied to
            // the van right after CreateVehicle, since the create call here takes only a position.
            Globals.heading = 248;
            // The drop-off point and the van spawn are cleared of peds within 10 units first, so
            // the scene starts empty. Vehicles near the spawn are removed so the new van does not
            // collide with them.
            Ped[] peds = World.GetNearbyPeds(new Vector3(2055, 3178, 44), 10);
            // Each ped in the returned array is deleted. An empty array leaves the loop with
            // nothing to do. This first pass clears the drop-off point 2055, 3178, 44. The
            // delivery stage below measures distances against that point, and so do both later
            // hand-overs, the marker and the van blip checks.
            for (int i = 0; i < peds.Length; i++)
            {
                peds[i].Delete();
            }
            // The second pass clears a 10-unit radius around the van spawn read from Globals, so
            // the van does not appear among ambient peds. It is a separate query because the spawn
            // and the drop-off are far apart on the map.
            Ped[] peds2 = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 10);
            for (int i = 0; i < peds2.Length; i++)
            {
                peds2[i].Delete();
            }
            // Vehicle clearing covers only the spawn point, not the drop-off. CreateVehicle below
            // places the van at that exact point, so a parked car left there could overlap it.
            foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 10))
            {
                v.Delete();
            }
            // This van lives through the whole mission. It is the steal target and then the frozen
            // drop-off hub that carries the delivery blips. It is the seat used in both hand-over
            // scenes and the outfit change, and finally the vehicle the crew board for the drive
            // to the bank. Later stages reach it only through this local, so every stage's checks
            // refer to this one object.
            Vehicle vehicle = World.CreateVehicle(VehicleHash.Burrito3, new Vector3(Globals.xpos, Globals.ypos, Globals.zpos));
            vehicle.Heading = Globals.heading;
            vehicle.PrimaryColor = VehicleColor.MatteWhite;
            // AddBlip attaches the blip to the van, so it follows the van if the van moves. Blips
            // from World.CreateBlip differ: they stay at fixed coordinates. CurrentBlip refers to
            // the attached blip only after this call, so the four blip settings come afterwards.
            vehicle.AddBlip();
            vehicle.CurrentBlip.Sprite = BlipSprite.GetawayCar;
            vehicle.CurrentBlip.Name = "Getaway Vehicle";
            vehicle.CurrentBlip.Color = BlipColor.Blue;
            // ShowRoute draws a GPS route to the blip. Every target blip in this method sets it,
            // so each stage gives the player a route to its current target. The guard and crew
            // blips do not set it.
            vehicle.CurrentBlip.ShowRoute = true;
            // The alarm and hotwiring make taking the van a theft, not just getting in.
            vehicle.HasAlarm = true;
            vehicle.NeedsToBeHotwired = true;
            // Only black is raised here. black2 is raised later, when the delivery stage starts,
            // so the delivery loop cannot run before the player has got into the van.
            black = true;
            black2 = false;
            black3 = false;
            // Mission stages are nested loops, each run by one of the flags black, black2 and
            // black3. A failure sets all three to false and breaks. The break leaves only the
            // innermost loop; each outer loop then ends when it re-checks its flag. Any new exit
            // path must clear the flags the same way, or an outer loop keeps running.
            while (black == true)
            {
                TickWhile();
                // Every loop waits 5 ms per pass so control goes back to the game and the game
                // keeps running. TickWhile is called on each pass so its per-frame work goes on
                // while this method blocks.
                Script.Wait(5);
                // This loop runs until the player sits in the van. Death or a wrecked van also
                // ends it, through the flags and a break. After it ends, the check below decides
                // whether the delivery stage starts. Because the flags are cleared on failure, the
                // outer loop then ends as well.
                while (Game.Player.Character.CurrentVehicle != vehicle)
                {
                    // Death during the steal stage removes the van and its blip. It shows no
                    // message and leaves Globals.progress as it is, because progress is reset only
                    // in the stages after delivery. After the break, the flags are false and the
                    // player is not in the van, so the delivery check below fails and the outer
                    // loop ends.
                    if (Game.Player.IsDead)
                    {
                        // Exists is checked before Remove, and before Delete below, so a blip or
                        // van that is already gone is not touched a second time. Each cleanup path
                        // in this method uses this guard before removing a blip or deleting the
                        // pickup or the van.
                        if (vehicle.CurrentBlip.Exists())
                        {
                            vehicle.CurrentBlip.Remove();
                        }
                        if (vehicle.Exists())
                        {
                            vehicle.Delete();
                        }
                        black = false;
                        black2 = false;
                        black3 = false;
                        break;
                    }
                    // The van counts as lost once it can no longer be driven, not only when it has
                    // been deleted. The screen fades out so the van is removed out of view, and
                    // the flags stop every stage.
                    if (vehicle.IsDriveable == false)
                    {
                        // The fade takes 1000 ms and the script waits the same 1000 ms, so the van
                        // and blip are removed only after the fade has had its full time. The fade
                        // in below uses the same pairing, so the screen is back before the failure
                        // sound and notice.
                        Game.FadeScreenOut(1000);
                        Script.Wait(1000);
                        if (vehicle.CurrentBlip.Exists())
                        {
                            vehicle.CurrentBlip.Remove();
                        }
                        if (vehicle.Exists())
                        {
                            vehicle.Delete();
                        }
                        black = false;
                        black2 = false;
                        black3= false;
                        Game.FadeScreenIn(1000);
                        Script.Wait(1000);
                        // The failure sound and message come after the fade in. The van and its
                        // blip are gone by then and all three flags are already false, so the
                        // break only has to leave this loop.
                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                        GTA.UI.Notify("~b~Heist: Heist failed, the vehicle was destroyed.", false);
                        break;
                    }
                    TickWhile();
                    Script.Wait(5);
                    // The subtitle is reissued on each pass with a 5000 ms duration. It therefore
                    // stays up for as long as the player is out of the van, until the next stage's
                    // prompt replaces it.
                    GTA.UI.ShowSubtitle("Steal the ~g~getaway vehicle.", 5000);
                }
                // This stage is reached only when the player is in the van. After a failure in the
                // loop above, the condition is false and the outer flag ends the mission.
                if (Game.Player.Character.CurrentVehicle == vehicle)
                {
                    // The steal blip on the van is removed before the fixed drop-off blip is
                    // created, so only one target shows on the map. The van then has no blip of
                    // its own until the equipment carry-back stage attaches a new one.
                    if (vehicle.CurrentBlip.Exists())
                    {
                        vehicle.CurrentBlip.Remove();
                    }
                    // The drop-off blip is created once here. The delivery loop re-creates it
                    // whenever it has gone and the player is more than 3 units away.
                    Blip blip = World.CreateBlip(new Vector3(2055, 3178, 44));
                    // The drop-off blip is yellow and named Drop Off. These are the same settings
                    // that the re-creation further down repeats, and that the later van blips for
                    // both hand-overs use.
                    blip.Color = BlipColor.Yellow;
                    blip.Name = "Drop Off";
                    blip.ShowRoute = true;
                    black2 = true;
                    // The delivery loop keeps running until delivery, death or a wrecked van
                    // clears black2. Its two failure branches repeat the steal stage's cleanup,
                    // with removal of the drop-off blip added.
                    while (black2 == true)
                    {
                        // On death here both blips are removed, the drop-off blip and any blip
                        // still on the van. The van is then deleted. As in the steal stage,
                        // progress is not reset and no message is shown.
                        if (Game.Player.IsDead)
                        {
                            if (blip.Exists())
                            {
                                blip.Remove();
                            }
                            if (vehicle.CurrentBlip.Exists())
                            {
                                vehicle.CurrentBlip.Remove();
                            }
                            if (vehicle.Exists())
                            {
                                vehicle.Delete();
                            }
                            black = false;
                            black2 = false;
                            black3 = false;
                            break;
                        }
                        // A wrecked van during delivery follows the steal stage's fade, delete and
                        // notify sequence. It also removes the drop-off blip before the van, so
                        // the map keeps no target for a mission that has ended.
                        if (vehicle.IsDriveable == false)
                        {
                            Game.FadeScreenOut(1000);
                            Script.Wait(1000);
                            if (blip.Exists())
                            {
                                blip.Remove();
                            }
                            if (vehicle.CurrentBlip.Exists())
                            {
                                vehicle.CurrentBlip.Remove();
                            }
                            if (vehicle.Exists())
                            {
                                vehicle.Delete();
                            }
                            black = false;
                            black2 = false;
                            black3 = false;
                            Game.FadeScreenIn(1000);
                            Script.Wait(1000);
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            GTA.UI.Notify("~b~Heist: Heist failed, the vehicle was destroyed.", false);
                            break;
                        }
                        TickWhile();
                        Script.Wait(5);
                        // The marker is drawn only within 40 units, so it is not drawn every frame
                        // from far away.
                        if (Game.Player.Character.Position.DistanceTo(new Vector3(2055, 3178, 44)) < 40)
                        {
                            // Vector3 is a struct, so changing pos.Z below alters only this local
                            // copy and does not move the player.
                            Vector3 pos = Game.Player.Character.Position;
                            // The player's height above ground is subtracted to get the ground Z
                            // under the player. The marker is drawn at the drop-off X and Y on
                            // that ground height, not at the fixed Z of 44. For example, at Z 46.0
                            // with 1.5 above ground, the marker sits at 44.5.
                            pos.Z = (Game.Player.Character.Position.Z - Game.Player.Character.HeightAboveGround);
                            // A marker drawn with DrawMarker shows only for the frame it is drawn
                            // in, so it is called on every pass while in range. Its X and Y are
                            // the drop-off point, not the player's. Only the height comes from
                            // pos. The zero direction and rotation vectors and the 0.5 scale on
                            // each axis give a small vertical cylinder in yellow.
                            World.DrawMarker(MarkerType.VerticalCylinder, new Vector3(2055, 3178, pos.Z), new Vector3(0, 0, 0), new Vector3(0, 0, 0), new Vector3(0.5f, 0.5f, 0.5f), Color.Yellow, false, true, 2, false, "", "", false);
                        }
                        // This check and the one below both use 3 units as a strict bound. At
                        // exactly 3 neither branch runs for that frame.
                        if (Game.Player.Character.Position.DistanceTo(new Vector3(2055, 3178, 44)) > 3)
                        {
                            // Only this branch re-creates the drop-off blip, with the same colour,
                            // name and route as at first creation. Once the player is within 3
                            // units, delivery removes the blip instead, and this stage does not
                            // bring it back.
                            if (blip.Exists() == false)
                            {
                                blip = World.CreateBlip(new Vector3(2055, 3178, 44));
                                blip.Color = BlipColor.Yellow;
                                blip.Name = "Drop Off";
                                blip.ShowRoute = true;
                            }
                            // The delivery prompt is shown only beyond 3 units. Inside that range
                            // the delivery branch runs in the same pass and starts the next stage,
                            // so the prompt is not needed there.
                            GTA.UI.ShowSubtitle("Deliver the ~g~van ~w~to the ~y~drop off.", 5000);
                        }
                        // Delivery: the van is frozen, made invincible and locked. It stays at the
                        // drop-off as the hub for the later stages, and the player cannot drive it
                        // away.
                        if (Game.Player.Character.Position.DistanceTo(new Vector3(2055, 3178, 44)) < 3)
                        {
                            // The blip goes first. The player is then told to leave the van, and
                            // in the same frame the van is frozen, made invincible and locked.
                            // Freezing at once keeps the van on this point, and both hand-overs
                            // later test their distance against this same point rather than
                            // against the van.
                            if (blip.Exists())
                            {
                                blip.Remove();
                            }
                            Game.Player.Character.Task.LeaveVehicle();
                            vehicle.FreezePosition = true;
                            vehicle.IsInvincible = true;
                            vehicle.LockStatus = VehicleLockStatus.Locked;
                            // The next briefing is posted in the same frame as delivery, before
                            // the Grapeseed site is built, so the player sees it while still
                            // getting out of the van.
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            GTA.UI.Notify("~b~Heist: ~w~Great, now we're going to need to get ourselves some Juggernaut Suits. A plane has landed at Grapeseed transporting some, steal them and deliver it to the van.", false);
                            // All three flags are cleared, so once the Grapeseed block below hands
                            // control back, neither the delivery loop nor the steal loop runs
                            // again. black is raised again just before the Grapeseed loop. That
                            // loop therefore runs even though the two outer loops are already
                            // marked to end.
                            black = false;
                            black2 = false;
                            black3 = false;
                            // The Grapeseed site is cleared within 100 units of the plane spot
                            // before the guards are spawned. Ambient peds then do not mix with the
                            // guard fight. Vehicles are cleared only within 10 units, enough for
                            // the plane and the van spawn points.
                            Ped[] peds3 = World.GetNearbyPeds(new Vector3(2135, 4781, 41), 100);
                            for (int i = 0; i < peds3.Length; i++)
                            {
                                peds3[i].Delete();
                            }
                            foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(2135, 4781, 41), 10))
                            {
                                v.Delete();
                            }
                            // The plane and the second van are part of the scene only. Nothing
                            // below reads plane or van again. They are removed by the radius
                            // sweeps of vehicles at this site: the plane lies about 11 units and
                            // the van about 4 units from the bag point, both inside the 30-unit
                            // passes.
                            Vehicle plane = World.CreateVehicle(VehicleHash.Dodo, new Vector3(2135, 4781, 41));
                            plane.Heading = 34;
                            Vehicle van = World.CreateVehicle(VehicleHash.GBurrito2, new Vector3(2127, 4793, 40));
                            van.Heading = 357;
                            // Grabbing the bag is detected when this pickup object stops existing.
                            // The loop below keys on ObjectExists, not on any event.
                            Pickup pickup = World.CreatePickup(PickupType.CustomScript, new Vector3(2127, 4789, 41), new Model("prop_cs_heist_bag_01"), 1000);
                            // The blip sits at Z 40 while the pickup is at Z 41, and the map
                            // position uses X and Y. The blip stays fixed at the bag's spawn point
                            // and is removed as soon as the bag is taken.
                            Blip blip2 = World.CreateBlip(new Vector3(2127, 4789, 40));
                            // The sprite is set by a raw number cast to BlipSprite. The same value
                            // is used again for the weapons bag blip, so both bags share one map
                            // icon.
                            blip2.Sprite = (BlipSprite)586;
                            blip2.Color = BlipColor.Green;
                            blip2.Name = "Juggernaut Suits";
                            blip2.ShowRoute = true;
                            // All guards share this relationship group hash. With the group set,
                            // they attack the player instead of reacting as civilians.
                            int relation = Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");
                            // The guard model is given by name as a string and turned into a
                            // Model. All six Grapeseed guards use this model and the same setup
                            // steps: health, weapon, relationship group and, further down, a red
                            // blip.
                            Ped p = World.CreatePed("s_m_m_highsec_01", new Vector3(2147, 4794, 41));
                            // Each guard gets 250 health and a rifle with 9999 rounds, so a guard
                            // does not run dry during the fight.
                            p.Health = 250;
                            // The first boolean equips the rifle at once, so each guard spawns
                            // holding it. The Lago Zancudo guards get the same call shape with a
                            // MicroSMG.
                            p.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
                            // The group hash computed above is set by native call on each guard in
                            // turn. So all six Grapeseed guards, and later the four Lago Zancudo
                            // guards, end up in one shared group.
                            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p, relation);
                            // p2 to p6 repeat the same four lines at other points around the
                            // plane. The positions run from X 2109 to 2157 and from Y 4764 to
                            // 4794. All are inside the 100-unit area cleared above, so no ambient
                            // ped stands among them.
                            Ped p2 = World.CreatePed("s_m_m_highsec_01", new Vector3(2157, 4780, 41));
                            p2.Health = 250;
                            p2.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
                            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p2, relation);
                            Ped p3 = World.CreatePed("s_m_m_highsec_01", new Vector3(2112, 4764, 41));
                            p3.Health = 250;
                            p3.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
                            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p3, relation);
                            Ped p4 = World.CreatePed("s_m_m_highsec_01", new Vector3(2109, 4780, 41));
                            p4.Health = 250;
                            p4.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
                            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p4, relation);
                            // p5 and p6 stand closest to the bag at 2127, 4789. p5 is about 9
                            // units from it and p6 about 7, so the bag cannot be reached without
                            // passing near them.
                            Ped p5 = World.CreatePed("s_m_m_highsec_01", new Vector3(2136, 4787, 40));
                            p5.Health = 250;
                            p5.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
                            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p5, relation);
                            Ped p6 = World.CreatePed("s_m_m_highsec_01", new Vector3(2125, 4782, 40));
                            p6.Health = 250;
                            p6.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
                            Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p6, relation);
                            // The red blips mark the guards. Each guard's blip is removed on the
                            // frame it is seen dead, so the map shows only live guards.
                            p.AddBlip();
                            p.CurrentBlip.Color = BlipColor.Red;
                            p2.AddBlip();
                            p2.CurrentBlip.Color = BlipColor.Red;
                            p3.AddBlip();
                            p3.CurrentBlip.Color = BlipColor.Red;
                            p4.AddBlip();
                            p4.CurrentBlip.Color = BlipColor.Red;
                            p5.AddBlip();
                            p5.CurrentBlip.Color = BlipColor.Red;
                            p6.AddBlip();
                            p6.CurrentBlip.Color = BlipColor.Red;
                            // This reuses the same black field as the steal loop. The Grapeseed
                            // loop ends only with black false or by the method returning. So when
                            // control reaches the outer steal loop again, it also reads false and
                            // stops.
                            black = true;
                            while (black == true)
                            {
                                // The null check keeps ObjectExists from being called on a pickup
                                // that failed to spawn. When the pickup exists, the whole
                                // equipment stage and every later stage run inside this branch, so
                                // the rest of the mission is nested here.
                                if (pickup != null)
                                {
                                    // The inner loop runs until the bag is picked up. Death ends
                                    // it by clearing the flags and Globals.progress, then cleaning
                                    // the site.
                                    while (pickup.ObjectExists())
                                    {
                                        // A dead guard's blip is removed once. After that Exists
                                        // is false and the check does nothing. These six checks
                                        // run on every pass, so blips disappear as guards fall
                                        // without a separate kill count. The same checks repeat in
                                        // the wanted and not-wanted loops of this stage, so guards
                                        // killed later still lose their blips.
                                        if (p.IsDead && p.CurrentBlip.Exists())
                                        {
                                            p.CurrentBlip.Remove();
                                        }
                                        if (p2.IsDead && p2.CurrentBlip.Exists())
                                        {
                                            p2.CurrentBlip.Remove();
                                        }
                                        if (p3.IsDead && p3.CurrentBlip.Exists())
                                        {
                                            p3.CurrentBlip.Remove();
                                        }
                                        if (p4.IsDead && p4.CurrentBlip.Exists())
                                        {
                                            p4.CurrentBlip.Remove();
                                        }
                                        if (p5.IsDead && p5.CurrentBlip.Exists())
                                        {
                                            p5.CurrentBlip.Remove();
                                        }
                                        if (p6.IsDead && p6.CurrentBlip.Exists())
                                        {
                                            p6.CurrentBlip.Remove();
                                        }
                                        // On death, each guard blip and the bag blip are removed,
                                        // and the bag is deleted if it is still there. Guards are
                                        // not deleted one by one. The ped sweep below deletes
                                        // whichever peds stand within 30 units of the bag point,
                                        // which is where this failure path differs from the later
                                        // ones at this site.
                                        if (Game.Player.IsDead)
                                        {
                                            if (p.CurrentBlip.Exists())
                                            {
                                                p.CurrentBlip.Remove();
                                            }
                                            if (p2.CurrentBlip.Exists())
                                            {
                                                p2.CurrentBlip.Remove();
                                            }
                                            if (p3.CurrentBlip.Exists())
                                            {
                                                p3.CurrentBlip.Remove();
                                            }
                                            if (p4.CurrentBlip.Exists())
                                            {
                                                p4.CurrentBlip.Remove();
                                            }
                                            if (p5.CurrentBlip.Exists())
                                            {
                                                p5.CurrentBlip.Remove();
                                            }
                                            if (p6.CurrentBlip.Exists())
                                            {
                                                p6.CurrentBlip.Remove();
                                            }
                                            if (pickup.ObjectExists())
                                            {
                                                pickup.Delete();
                                            }
                                            if (blip2.Exists())
                                            {
                                                blip2.Remove();
                                            }
                                            // Globals.progress goes back to 0 on any failure after
                                            // the van is delivered. Other code reading it sees the
                                            // heist as not started.
                                            Globals.progress = 0;
                                            black = false;
                                            black2 = false;
                                            black3 = false;
                                            // Cleanup uses a 30-unit radius here. The later
                                            // failure paths for this site use 100 for peds, so the
                                            // two clean different areas.
                                            Ped[] peds4 = World.GetNearbyPeds(new Vector3(2127, 4789, 40), 30);
                                            for (int i = 0; i < peds4.Length; i++)
                                            {
                                                peds4[i].Delete();
                                            }
                                            // Vehicles within 30 units of the bag point go as
                                            // well. This takes the plane and the parked van, both
                                            // well inside that radius.
                                            foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(2127, 4789, 40), 30))
                                            {
                                                v.Delete();
                                            }
                                            // The break leaves only the bag loop. The flags are
                                            // now false, so the Grapeseed loop, the delivery loop
                                            // and the steal loop each end as control returns to
                                            // them, and the method finishes.
                                            break;
                                        }
                                        // The prompt is reissued on every pass. It comes before
                                        // the wait, so the bag check after the wait can switch to
                                        // the carry-back stage in the same pass.
                                        GTA.UI.ShowSubtitle("Steal the ~g~equipment.", 5000);
                                        TickWhile();
                                        Script.Wait(5);
                                        // Checked again after the wait because the bag can be
                                        // taken during that frame. This starts the carry-back
                                        // stage without another pass of the loop.
                                        if (pickup.ObjectExists() == false)
                                        {
                                            // GiveBag shows the bag on the player while it is
                                            // being carried. RemoveBag takes it off when it is
                                            // handed over at the van.
                                            GiveBag();
                                            // The bag blip goes as soon as the bag is carried. The
                                            // only target left on the map is then the van.
                                            if (blip2.Exists())
                                            {
                                                blip2.Remove();
                                            }
                                            // The van takes over as the drop-off target, so the
                                            // blip follows the van instead of a fixed point.
                                            vehicle.AddBlip();
                                            vehicle.CurrentBlip.Name = "Drop Off";
                                            vehicle.CurrentBlip.Color = BlipColor.Yellow;
                                            vehicle.CurrentBlip.ShowRoute = true;
                                            // black2 is reused for the carry-back loop. It was
                                            // cleared at delivery, so it must be raised again here
                                            // for the loop to run. black3 is lowered together with
                                            // it.
                                            black2 = true;
                                            black3 = false;
                                            while (black2 == true)
                                            {
                                                // Death while carrying the bag, before any wanted
                                                // check, removes every guard blip and the van blip.
                                                // The bag blip and the pickup are already gone at
                                                // this point, so they are not handled. The van is
                                                // not deleted: it stays frozen at the drop-off.
                                                if (Game.Player.IsDead)
                                                {
                                                    if (p.CurrentBlip.Exists())
                                                    {
                                                        p.CurrentBlip.Remove();
                                                    }
                                                    if (p2.CurrentBlip.Exists())
                                                    {
                                                        p2.CurrentBlip.Remove();
                                                    }
                                                    if (p3.CurrentBlip.Exists())
                                                    {
                                                        p3.CurrentBlip.Remove();
                                                    }
                                                    if (p4.CurrentBlip.Exists())
                                                    {
                                                        p4.CurrentBlip.Remove();
                                                    }
                                                    if (p5.CurrentBlip.Exists())
                                                    {
                                                        p5.CurrentBlip.Remove();
                                                    }
                                                    if (p6.CurrentBlip.Exists())
                                                    {
                                                        p6.CurrentBlip.Remove();
                                                    }
                                                    if (vehicle.CurrentBlip.Exists())
                                                    {
                                                        vehicle.CurrentBlip.Remove();
                                                    }
                                                    Globals.progress = 0;
                                                    black = false;
                                                    black2 = false;
                                                    black3 = false;
                                                    Ped[] peds4 = World.GetNearbyPeds(new Vector3(2127, 4789, 40), 30);
                                                    for (int i = 0; i < peds4.Length; i++)
                                                    {
                                                        peds4[i].Delete();
                                                    }
                                                    foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(2127, 4789, 40), 30))
                                                    {
                                                        v.Delete();
                                                    }
                                                    // The break ends the carry-back loop. The bag loop
                                                    // around it then ends as well because the pickup no
                                                    // longer exists, and the cleared flags end the loops
                                                    // above.
                                                    break;
                                                }
                                                TickWhile();
                                                Script.Wait(5);
                                                // While the player is wanted, the van blip is hidden
                                                // and the player is told to lose the cops. Delivery
                                                // is possible only at wanted level 0.
                                                while (Game.Player.WantedLevel >= 1)
                                                {
                                                    // Dead guards keep losing their blips while the
                                                    // player evades the police. This loop can last many
                                                    // frames, and guards left alive can still be killed
                                                    // during it.
                                                    if (p.IsDead && p.CurrentBlip.Exists())
                                                    {
                                                        p.CurrentBlip.Remove();
                                                    }
                                                    if (p2.IsDead && p2.CurrentBlip.Exists())
                                                    {
                                                        p2.CurrentBlip.Remove();
                                                    }
                                                    if (p3.IsDead && p3.CurrentBlip.Exists())
                                                    {
                                                        p3.CurrentBlip.Remove();
                                                    }
                                                    if (p4.IsDead && p4.CurrentBlip.Exists())
                                                    {
                                                        p4.CurrentBlip.Remove();
                                                    }
                                                    if (p5.IsDead && p5.CurrentBlip.Exists())
                                                    {
                                                        p5.CurrentBlip.Remove();
                                                    }
                                                    if (p6.IsDead && p6.CurrentBlip.Exists())
                                                    {
                                                        p6.CurrentBlip.Remove();
                                                    }
                                                    // Death while wanted uses the same cleanup as the
                                                    // death check of the carry-back loop. It sweeps peds
                                                    // within 100 units of the bag point instead of 30,
                                                    // which also reaches every guard spawn point.
                                                    if (Game.Player.IsDead)
                                                    {
                                                        if (p.CurrentBlip.Exists())
                                                        {
                                                            p.CurrentBlip.Remove();
                                                        }
                                                        if (p2.CurrentBlip.Exists())
                                                        {
                                                            p2.CurrentBlip.Remove();
                                                        }
                                                        if (p3.CurrentBlip.Exists())
                                                        {
                                                            p3.CurrentBlip.Remove();
                                                        }
                                                        if (p4.CurrentBlip.Exists())
                                                        {
                                                            p4.CurrentBlip.Remove();
                                                        }
                                                        if (p5.CurrentBlip.Exists())
                                                        {
                                                            p5.CurrentBlip.Remove();
                                                        }
                                                        if (p6.CurrentBlip.Exists())
                                                        {
                                                            p6.CurrentBlip.Remove();
                                                        }
                                                        if (vehicle.CurrentBlip.Exists())
                                                        {
                                                            vehicle.CurrentBlip.Remove();
                                                        }
                                                        Globals.progress = 0;
                                                        black = false;
                                                        black2 = false;
                                                        black3 = false;
                                                        Ped[] peds5 = World.GetNearbyPeds(new Vector3(2127, 4789, 40), 100);
                                                        for (int i = 0; i < peds5.Length; i++)
                                                        {
                                                            peds5[i].Delete();
                                                        }
                                                        foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(2127, 4789, 40), 30))
                                                        {
                                                            v.Delete();
                                                        }
                                                        // This break leaves only the wanted loop. What runs
                                                        // next depends on the wanted level at that moment,
                                                        // since the loop that follows tests nothing else.
                                                        break;
                                                    }
                                                    // The van blip is removed on every pass, so a blip
                                                    // added on an earlier pass is taken away again on
                                                    // the next frame. Only the not-wanted loop and the
                                                    // check near the end of the carry-back loop bring it
                                                    // back.
                                                    if (vehicle.CurrentBlip.Exists())
                                                    {
                                                        vehicle.CurrentBlip.Remove();
                                                    }
                                                    TickWhile();
                                                    Script.Wait(5);
                                                    GTA.UI.ShowSubtitle("Lose the Cops.", 5000);
                                                }
                                                // This loop runs while the player has no wanted
                                                // level and tests nothing else. It ends when a
                                                // wanted level appears. Control then passes through
                                                // the end of the carry-back loop and back into the
                                                // wanted loop. On delivery it does not end: the
                                                // weapons stage and all later stages run inside it.
                                                while (Game.Player.WantedLevel < 1)
                                                {
                                                    // The van blip comes back when the player is no
                                                    // longer wanted. The 7.5 threshold is a little wider
                                                    // than the 7-unit delivery range, so between 7 and
                                                    // 7.5 units the blip is neither shown again nor
                                                    // delivered.
                                                    if (vehicle.CurrentBlip.Exists() == false && Game.Player.Character.Position.DistanceTo(new Vector3(2055, 3178, 44)) > 7.5)
                                                    {
                                                        // The blip is rebuilt with the same name, colour and
                                                        // route as when the bag was first taken. The blips
                                                        // from before and after the police are therefore the
                                                        // same.
                                                        vehicle.AddBlip();
                                                        vehicle.CurrentBlip.Name = "Drop Off";
                                                        vehicle.CurrentBlip.Color = BlipColor.Yellow;
                                                        vehicle.CurrentBlip.ShowRoute = true;
                                                    }
                                                    // Guard blips are pruned here too, in the same way
                                                    // as in the other loops of this stage.
                                                    if (p.IsDead && p.CurrentBlip.Exists())
                                                    {
                                                        p.CurrentBlip.Remove();
                                                    }
                                                    if (p2.IsDead && p2.CurrentBlip.Exists())
                                                    {
                                                        p2.CurrentBlip.Remove();
                                                    }
                                                    if (p3.IsDead && p3.CurrentBlip.Exists())
                                                    {
                                                        p3.CurrentBlip.Remove();
                                                    }
                                                    if (p4.IsDead && p4.CurrentBlip.Exists())
                                                    {
                                                        p4.CurrentBlip.Remove();
                                                    }
                                                    if (p5.IsDead && p5.CurrentBlip.Exists())
                                                    {
                                                        p5.CurrentBlip.Remove();
                                                    }
                                                    if (p6.IsDead && p6.CurrentBlip.Exists())
                                                    {
                                                        p6.CurrentBlip.Remove();
                                                    }
                                                    // Delivery range is 7 units from the drop-off point,
                                                    // not from the van. The van was frozen there, so the
                                                    // two match.
                                                    if (Game.Player.Character.Position.DistanceTo(new Vector3(2055, 3178, 44)) < 7)
                                                    {
                                                        // The van blip is removed on arrival. The van stays
                                                        // frozen at the drop-off, so it is not needed as a
                                                        // target during the scene.
                                                        if (vehicle.CurrentBlip.Exists())
                                                        {
                                                            vehicle.CurrentBlip.Remove();
                                                        }
                                                        // The whole Grapeseed site goes once the equipment
                                                        // is delivered: peds within 100 units of the bag
                                                        // point and vehicles within 30. That covers all six
                                                        // guard spawn points, the plane and the parked van.
                                                        Ped[] peds5 = World.GetNearbyPeds(new Vector3(2127, 4789, 40), 100);
                                                        for (int i = 0; i < peds5.Length; i++)
                                                        {
                                                            peds5[i].Delete();
                                                        }
                                                        foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(2127, 4789, 40), 30))
                                                        {
                                                            v.Delete();
                                                        }
                                                        // The van is unlocked only for the hand-over scene
                                                        // and locked again afterwards. The player is unable
                                                        // to take it between stages.
                                                        vehicle.FreezePosition = true;
                                                        vehicle.IsInvincible = true;
                                                        vehicle.LockStatus = VehicleLockStatus.Unlocked;
                                                        // Control is taken from the player during the scene.
                                                        // Input cannot then cut off the enter and leave
                                                        // tasks timed by the waits below.
                                                        Game.Player.CanControlCharacter = false;
                                                        // The enter task runs against the van that was just
                                                        // unlocked above. The right rear seat is the same
                                                        // one used for the weapons hand-over later.
                                                        Game.Player.Character.Task.EnterVehicle(vehicle, VehicleSeat.RightRear);
                                                        // The waits of 2500, 1000 and 1000 ms give the enter
                                                        // task time to finish before the bag is removed and
                                                        // before the leave task starts.
                                                        Script.Wait(2500);
                                                        // The bag comes off while the player is seated,
                                                        // between the enter wait and the leave task, so it
                                                        // is never removed while the player is still outside
                                                        // the van.
                                                        RemoveBag();
                                                        Script.Wait(1000);
                                                        // The leave task names the van and passes true as
                                                        // its second argument. Control is handed back only
                                                        // after a further 1000 ms, once the player is out.
                                                        Game.Player.Character.Task.LeaveVehicle(vehicle, true);
                                                        Script.Wait(1000);
                                                        Game.Player.CanControlCharacter = true;
                                                        // The van is locked again as soon as the player is
                                                        // out. It stays frozen and invincible until after
                                                        // the weapons hand-over.
                                                        vehicle.LockStatus = VehicleLockStatus.Locked;
                                                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                                        // The weapons briefing uses the Job: prefix, as the
                                                        // crew briefing does, where the earlier briefings
                                                        // use Heist:.
                                                        GTA.UI.Notify("~b~Job: ~w~Great, now we're going to need to source some special weapons. A boat has been spotted smuggling them in to Lago Zancudo, steal them and bring them back.", false);
                                                        black = false;
                                                        black2 = false;
                                                        black3 = true;
                                                        // black is set false and then true. The last
                                                        // assignment wins, so the weapons stage loop below
                                                        // runs.
                                                        black = true;
                                                        // The Lago Zancudo site is cleared within 50 units
                                                        // before its boat, car, bag and guards are spawned.
                                                        Ped[] peds6 = World.GetNearbyPeds(new Vector3(-2638, 2754, 2.9f), 50);
                                                        for (int i = 0; i < peds6.Length; i++)
                                                        {
                                                            peds6[i].Delete();
                                                        }
                                                        foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(-2638, 2754, 2.9f), 50))
                                                        {
                                                            v.Delete();
                                                        }
                                                        // The dinghy is placed at Z 0.3 on the water and the
                                                        // Baller at 2.8 on land, and each gets a driver
                                                        // below. As with the plane at Grapeseed, neither is
                                                        // read again after its driver is seated. Both lie
                                                        // inside the 50-unit vehicle sweeps of this site.
                                                        Vehicle veh = World.CreateVehicle(VehicleHash.Dinghy, new Vector3(-2638, 2768, 0.3f));
                                                        veh.Heading = 263;
                                                        Vehicle veh2 = World.CreateVehicle(VehicleHash.Baller2, new Vector3(-2637, 2750, 2.8f));
                                                        veh2.Heading = 205;
                                                        // The weapons bag uses the same custom pickup type,
                                                        // model and value as the equipment bag. Its
                                                        // disappearance is what advances the stage.
                                                        Pickup pickup2 = World.CreatePickup(PickupType.CustomScript, new Vector3(-2638, 2754, 2.5f), new Model("prop_cs_heist_bag_01"), 1000);
                                                        Blip blip3 = World.CreateBlip(new Vector3(-2638, 2754, 2));
                                                        // This is the same raw sprite number as the
                                                        // equipment bag blip, so both bags show the same
                                                        // icon.
                                                        blip3.Sprite = (BlipSprite)586;
                                                        blip3.Color = BlipColor.Green;
                                                        blip3.Name = "Special Weapons";
                                                        blip3.ShowRoute = true;
                                                        // The Lago Zancudo guards reuse the relation hash
                                                        // computed at Grapeseed, so they join the same
                                                        // relationship group as the earlier guards. They
                                                        // carry MicroSMGs with the same 9999 rounds and 250
                                                        // health.
                                                        Ped p7 = World.CreatePed("s_m_m_highsec_01", new Vector3(-2644, 2762, 1));
                                                        p7.Health = 250;
                                                        p7.Weapons.Give(WeaponHash.MicroSMG, 9999, true, true);
                                                        Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p7, relation);
                                                        Ped p8 = World.CreatePed("s_m_m_highsec_01", new Vector3(-2634, 2751, 2));
                                                        p8.Health = 250;
                                                        p8.Weapons.Give(WeaponHash.MicroSMG, 9999, true, true);
                                                        Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p8, relation);
                                                        // p9 and p10 spawn at the same point as p8, then are
                                                        // put straight into the car and the boat as drivers.
                                                        // Because they are placed at once, the shared spawn
                                                        // point does not leave them stacked on foot.
                                                        Ped p9 = World.CreatePed("s_m_m_highsec_01", new Vector3(-2634, 2751, 2));
                                                        p9.Health = 250;
                                                        p9.Weapons.Give(WeaponHash.MicroSMG, 9999, true, true);
                                                        Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p9, relation);
                                                        // SetIntoVehicle places p9 in the Baller's driver
                                                        // seat at once, without an enter task. p10 is placed
                                                        // in the dinghy in the same way below.
                                                        p9.SetIntoVehicle(veh2, VehicleSeat.Driver);
                                                        Ped p10 = World.CreatePed("s_m_m_highsec_01", new Vector3(-2634, 2751, 2));
                                                        p10.Health = 250;
                                                        p10.Weapons.Give(WeaponHash.MicroSMG, 9999, true, true);
                                                        Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, p10, relation);
                                                        p10.SetIntoVehicle(veh, VehicleSeat.Driver);
                                                        // Four red blips are added, one per guard. The two
                                                        // drivers are included, and because each blip is
                                                        // attached to its ped it follows the driver in the
                                                        // vehicle.
                                                        p7.AddBlip();
                                                        p7.CurrentBlip.Color = BlipColor.Red;
                                                        p8.AddBlip();
                                                        p8.CurrentBlip.Color = BlipColor.Red;
                                                        p9.AddBlip();
                                                        p9.CurrentBlip.Color = BlipColor.Red;
                                                        p10.AddBlip();
                                                        p10.CurrentBlip.Color = BlipColor.Red;
                                                        // This loop runs the weapons stage. Unlike the
                                                        // Grapeseed loop, it yields at the top of each pass
                                                        // before the pickup check, so a pass with a null
                                                        // pickup still waits.
                                                        while (black == true)
                                                        {
                                                            TickWhile();
                                                            Script.Wait(5);
                                                            // Same pattern as the Grapeseed stage: taking the
                                                            // bag is detected when the pickup object stops
                                                            // existing.
                                                            if (pickup2 != null)
                                                            {
                                                                // This has the same structure as the equipment bag
                                                                // loop. Guard blips are pruned each pass, then come
                                                                // a death check, a prompt and a wait. Last, a second
                                                                // check switches to the carry-back stage.
                                                                while (pickup2.ObjectExists())
                                                                {
                                                                    if (p7.IsDead && p7.CurrentBlip.Exists())
                                                                    {
                                                                        p7.CurrentBlip.Remove();
                                                                    }
                                                                    if (p8.IsDead && p8.CurrentBlip.Exists())
                                                                    {
                                                                        p8.CurrentBlip.Remove();
                                                                    }
                                                                    if (p9.IsDead && p9.CurrentBlip.Exists())
                                                                    {
                                                                        p9.CurrentBlip.Remove();
                                                                    }
                                                                    if (p10.IsDead && p10.CurrentBlip.Exists())
                                                                    {
                                                                        p10.CurrentBlip.Remove();
                                                                    }
                                                                    // Death before taking the weapons removes the four
                                                                    // guard blips, the bag and its blip. It resets
                                                                    // progress and clears the flags, then sweeps peds
                                                                    // and vehicles within 50 units of the bag point.
                                                                    // That is the same radius that cleared the site
                                                                    // before the spawns.
                                                                    if (Game.Player.IsDead)
                                                                    {
                                                                        if (p7.CurrentBlip.Exists())
                                                                        {
                                                                            p7.CurrentBlip.Remove();
                                                                        }
                                                                        if (p8.CurrentBlip.Exists())
                                                                        {
                                                                            p8.CurrentBlip.Remove();
                                                                        }
                                                                        if (p9.CurrentBlip.Exists())
                                                                        {
                                                                            p9.CurrentBlip.Remove();
                                                                        }
                                                                        if (p10.CurrentBlip.Exists())
                                                                        {
                                                                            p10.CurrentBlip.Remove();
                                                                        }
                                                                        if (pickup2.ObjectExists())
                                                                        {
                                                                            pickup2.Delete();
                                                                        }
                                                                        if (blip3.Exists())
                                                                        {
                                                                            blip3.Remove();
                                                                        }
                                                                        Globals.progress = 0;
                                                                        black = false;
                                                                        black2 = false;
                                                                        black3 = false;
                                                                        Ped[] peds7 = World.GetNearbyPeds(new Vector3(-2638, 2754, 2.9f), 50);
                                                                        for (int i = 0; i < peds7.Length; i++)
                                                                        {
                                                                            peds7[i].Delete();
                                                                        }
                                                                        foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(-2638, 2754, 2.9f), 50))
                                                                        {
                                                                            v.Delete();
                                                                        }
                                                                        // The break leaves the bag loop, and the cleared
                                                                        // black flag then ends the weapons stage loop around
                                                                        // it.
                                                                        break;
                                                                    }
                                                                    GTA.UI.ShowSubtitle("Steal the ~g~weapons.", 5000);
                                                                    TickWhile();
                                                                    Script.Wait(5);
                                                                    // The second check after the wait catches a bag
                                                                    // taken during that frame, as in the equipment
                                                                    // stage.
                                                                    if (pickup2.ObjectExists() == false)
                                                                    {
                                                                        // GiveBag is called again for this second bag.
                                                                        // RemoveBag took off the first one at the equipment
                                                                        // hand-over, so the two calls alternate.
                                                                        GiveBag();
                                                                        if (blip3.Exists())
                                                                        {
                                                                            blip3.Remove();
                                                                        }
                                                                        // The van blip is added again. It was removed at the
                                                                        // equipment delivery, and the van still stands
                                                                        // frozen at the drop-off, so the route leads back
                                                                        // there.
                                                                        vehicle.AddBlip();
                                                                        vehicle.CurrentBlip.Name = "Drop Off";
                                                                        vehicle.CurrentBlip.Color = BlipColor.Yellow;
                                                                        vehicle.CurrentBlip.ShowRoute = true;
                                                                        // black2 is raised for the weapons carry-back loop
                                                                        // and black3 is lowered, in the same order as for
                                                                        // the equipment carry-back.
                                                                        black2 = true;
                                                                        black3 = false;
                                                                        while (black2 == true)
                                                                        {
                                                                            // Death during the weapons carry-back follows the
                                                                            // equipment version. It removes the four guard blips
                                                                            // and the van blip, resets progress, and sweeps the
                                                                            // Lago Zancudo site within 50 units of the bag
                                                                            // point.
                                                                            if (Game.Player.IsDead)
                                                                            {
                                                                                if (p7.CurrentBlip.Exists())
                                                                                {
                                                                                    p7.CurrentBlip.Remove();
                                                                                }
                                                                                if (p8.CurrentBlip.Exists())
                                                                                {
                                                                                    p8.CurrentBlip.Remove();
                                                                                }
                                                                                if (p9.CurrentBlip.Exists())
                                                                                {
                                                                                    p9.CurrentBlip.Remove();
                                                                                }
                                                                                if (p10.CurrentBlip.Exists())
                                                                                {
                                                                                    p10.CurrentBlip.Remove();
                                                                                }
                                                                                if (vehicle.CurrentBlip.Exists())
                                                                                {
                                                                                    vehicle.CurrentBlip.Remove();
                                                                                }
                                                                                Globals.progress = 0;
                                                                                black = false;
                                                                                black2 = false;
                                                                                black3 = false;
                                                                                Ped[] peds7 = World.GetNearbyPeds(new Vector3(-2638, 2754, 2.9f), 50);
                                                                                for (int i = 0; i < peds7.Length; i++)
                                                                                {
                                                                                    peds7[i].Delete();
                                                                                }
                                                                                foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(-2638, 2754, 2.9f), 50))
                                                                                {
                                                                                    v.Delete();
                                                                                }
                                                                                break;
                                                                            }
                                                                            TickWhile();
                                                                            Script.Wait(5);
                                                                            // This is the wanted loop of the weapons carry-back.
                                                                            // The van blip is removed each pass and the player
                                                                            // is told to lose the cops. Its death check sweeps
                                                                            // the Lago Zancudo site.
                                                                            while (Game.Player.WantedLevel >= 1)
                                                                            {
                                                                                if (p7.IsDead && p7.CurrentBlip.Exists())
                                                                                {
                                                                                    p7.CurrentBlip.Remove();
                                                                                }
                                                                                if (p8.IsDead && p8.CurrentBlip.Exists())
                                                                                {
                                                                                    p8.CurrentBlip.Remove();
                                                                                }
                                                                                if (p9.IsDead && p9.CurrentBlip.Exists())
                                                                                {
                                                                                    p9.CurrentBlip.Remove();
                                                                                }
                                                                                if (p10.IsDead && p10.CurrentBlip.Exists())
                                                                                {
                                                                                    p10.CurrentBlip.Remove();
                                                                                }
                                                                                if (Game.Player.IsDead)
                                                                                {
                                                                                    if (p7.CurrentBlip.Exists())
                                                                                    {
                                                                                        p7.CurrentBlip.Remove();
                                                                                    }
                                                                                    if (p8.CurrentBlip.Exists())
                                                                                    {
                                                                                        p8.CurrentBlip.Remove();
                                                                                    }
                                                                                    if (p9.CurrentBlip.Exists())
                                                                                    {
                                                                                        p9.CurrentBlip.Remove();
                                                                                    }
                                                                                    if (p10.CurrentBlip.Exists())
                                                                                    {
                                                                                        p10.CurrentBlip.Remove();
                                                                                    }
                                                                                    if (vehicle.CurrentBlip.Exists())
                                                                                    {
                                                                                        vehicle.CurrentBlip.Remove();
                                                                                    }
                                                                                    Globals.progress = 0;
                                                                                    black = false;
                                                                                    black2 = false;
                                                                                    black3 = false;
                                                                                    Ped[] peds7 = World.GetNearbyPeds(new Vector3(-2638, 2754, 2.9f), 50);
                                                                                    for (int i = 0; i < peds7.Length; i++)
                                                                                    {
                                                                                        peds7[i].Delete();
                                                                                    }
                                                                                    foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(-2638, 2754, 2.9f), 50))
                                                                                    {
                                                                                        v.Delete();
                                                                                    }
                                                                                    break;
                                                                                }
                                                                                if (vehicle.CurrentBlip.Exists())
                                                                                {
                                                                                    vehicle.CurrentBlip.Remove();
                                                                                }
                                                                                TickWhile();
                                                                                Script.Wait(5);
                                                                                GTA.UI.ShowSubtitle("Lose the Cops.", 5000);
                                                                            }
                                                                            // This loop tests only the wanted level, as in the
                                                                            // equipment stage. Delivery does not end it. The
                                                                            // outfit, crew and bank stages all run inside it,
                                                                            // and on that path the method leaves through the
                                                                            // return at the end of the bank scene.
                                                                            while (Game.Player.WantedLevel < 1)
                                                                            {
                                                                                // This loop yields at the top of each pass. The
                                                                                // equipment stage's version has no yield of its own
                                                                                // inside its not-wanted loop.
                                                                                TickWhile();
                                                                                Script.Wait(5);
                                                                                // This is the same blip rule as the equipment stage:
                                                                                // the blip returns beyond 7.5 units and the delivery
                                                                                // fires within 7.
                                                                                if (vehicle.CurrentBlip.Exists() == false && Game.Player.Character.Position.DistanceTo(new Vector3(2055, 3178, 44)) > 7.5)
                                                                                {
                                                                                    vehicle.AddBlip();
                                                                                    vehicle.CurrentBlip.Name = "Drop Off";
                                                                                    vehicle.CurrentBlip.Color = BlipColor.Yellow;
                                                                                    vehicle.CurrentBlip.ShowRoute = true;
                                                                                }
                                                                                if (p7.IsDead && p7.CurrentBlip.Exists())
                                                                                {
                                                                                    p7.CurrentBlip.Remove();
                                                                                }
                                                                                if (p8.IsDead && p8.CurrentBlip.Exists())
                                                                                {
                                                                                    p8.CurrentBlip.Remove();
                                                                                }
                                                                                if (p9.IsDead && p9.CurrentBlip.Exists())
                                                                                {
                                                                                    p9.CurrentBlip.Remove();
                                                                                }
                                                                                if (p10.IsDead && p10.CurrentBlip.Exists())
                                                                                {
                                                                                    p10.CurrentBlip.Remove();
                                                                                }
                                                                                // The prompt shows beyond 7 units and delivery fires
                                                                                // within 7, so at exactly 7 neither runs for that
                                                                                // frame.
                                                                                if (Game.Player.Character.Position.DistanceTo(new Vector3(2055, 3178, 44)) > 7)
                                                                                {
                                                                                    GTA.UI.ShowSubtitle("Deliver the ~g~weapons ~w~to the ~y~van.", 5000);
                                                                                }
                                                                                if (Game.Player.Character.Position.DistanceTo(new Vector3(2055, 3178, 44)) < 7)
                                                                                {
                                                                                    // Arrival removes the van blip. The Lago Zancudo
                                                                                    // site is then cleared with the same 50-unit radius
                                                                                    // used when it was built, while the player is far
                                                                                    // from it at the drop-off.
                                                                                    if (vehicle.CurrentBlip.Exists())
                                                                                    {
                                                                                        vehicle.CurrentBlip.Remove();
                                                                                    }
                                                                                    Ped[] peds7 = World.GetNearbyPeds(new Vector3(-2638, 2754, 2.9f), 50);
                                                                                    for (int i = 0; i < peds7.Length; i++)
                                                                                    {
                                                                                        peds7[i].Delete();
                                                                                    }
                                                                                    foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(-2638, 2754, 2.9f), 50))
                                                                                    {
                                                                                        v.Delete();
                                                                                    }
                                                                                    // The wait of 500 ms after unlocking gives the lock
                                                                                    // state time to apply before the enter task is
                                                                                    // given.
                                                                                    vehicle.LockStatus = VehicleLockStatus.Unlocked;
                                                                                    Script.Wait(500);
                                                                                    Game.Player.CanControlCharacter = false;
                                                                                    // The enter task here passes 1 as a third argument,
                                                                                    // which the equipment hand-over call does not pass.
                                                                                    // The wait before the bag is removed is 3000 ms
                                                                                    // rather than 2500.
                                                                                    Game.Player.Character.Task.EnterVehicle(vehicle, VehicleSeat.RightRear, 1);
                                                                                    Script.Wait(3000);
                                                                                    // RemoveBag runs before the look is read, so the bag
                                                                                    // is off the player when the outfit values are
                                                                                    // taken.
                                                                                    RemoveBag();
                                                                                    // The player's current look is read here, before
                                                                                    // SetDefaultClothes and the heist outfit calls below
                                                                                    // overwrite it. The order matters: reading it later
                                                                                    // would save the heist outfit, not the player's own.
                                                                                    // Slots 0 to 12 are read three ways. They are
                                                                                    // drawable, the native passed by hash, and palette.
                                                                                    // The values go into fields so the end of the heist
                                                                                    // can put them back.
                                                                                    int id = Game.Player.Character.Handle;
                                                                                    outfitdraw0 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 0);
                                                                                    outfitdraw1 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 1);
                                                                                    outfitdraw2 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 2);
                                                                                    outfitdraw3 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 3);
                                                                                    outfitdraw4 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 4);
                                                                                    outfitdraw5 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 5);
                                                                                    outfitdraw6 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 6);
                                                                                    outfitdraw7 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 7);
                                                                                    outfitdraw8 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 8);
                                                                                    outfitdraw9 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 9);
                                                                                    outfitdraw10 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 10);
                                                                                    outfitdraw11 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 11);
                                                                                    outfitdraw12 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, id, 12);
                                                                                    // The second set of reads uses a native given only
                                                                                    // by hash. It takes the same handle and slot
                                                                                    // arguments as the drawable reads and stores one
                                                                                    // result per slot.
                                                                                    outfittext0 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 0);
                                                                                    outfittext1 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 1);
                                                                                    outfittext2 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 2);
                                                                                    outfittext3 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 3);
                                                                                    outfittext4 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 4);
                                                                                    outfittext5 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 5);
                                                                                    outfittext6 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 6);
                                                                                    outfittext7 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 7);
                                                                                    outfittext8 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 8);
                                                                                    outfittext9 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 9);
                                                                                    outfittext10 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 10);
                                                                                    outfittext11 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 11);
                                                                                    outfittext12 = Function.Call<int>((Hash)0x04A355E041E004E6, id, 12);
                                                                                    // The palette reads complete the three sets for
                                                                                    // slots 0 to 12. That makes 39 fields in all, which
                                                                                    // hold the saved look through the crew and bank
                                                                                    // stages.
                                                                                    outfitpal0 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 0);
                                                                                    outfitpal1 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 1);
                                                                                    outfitpal2 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 2);
                                                                                    outfitpal3 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 3);
                                                                                    outfitpal4 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 4);
                                                                                    outfitpal5 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 5);
                                                                                    outfitpal6 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 6);
                                                                                    outfitpal7 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 7);
                                                                                    outfitpal8 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 8);
                                                                                    outfitpal9 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 9);
                                                                                    outfitpal10 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 10);
                                                                                    outfitpal11 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 11);
                                                                                    outfitpal12 = Function.Call<int>(Hash.GET_PED_PALETTE_VARIATION, id, 12);
                                                                                    // A 1000 ms wait separates the reads from the
                                                                                    // clothing change while the player sits in the van.
                                                                                    Script.Wait(1000);
                                                                                    // The outfit is reset to defaults before the
                                                                                    // per-character components are applied. Slots the
                                                                                    // branches below leave alone then fall back to
                                                                                    // defaults and do not keep pieces of the old outfit.
                                                                                    Game.Player.Character.SetDefaultClothes();
                                                                                    // Each character branch sets matching heist
                                                                                    // components for that model. Any other player model
                                                                                    // keeps only the defaults from the reset above.
                                                                                    if (Game.Player.Character.Model == PedHash.Franklin)
                                                                                    {
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 2, 2, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 3, 23, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 4, 16, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 5, 2, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 6, 17, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 8, 4, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 9, 6, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 11, 3, 0, 0);
                                                                                    }
                                                                                    // Michael's branch sets slots 2 to 9 except 7; for
                                                                                    // example slot 4 gets 25. Slot 11 keeps its default.
                                                                                    // The three branches test the model in separate if
                                                                                    // statements, and since a ped has one model, at most
                                                                                    // one of them runs.
                                                                                    if (Game.Player.Character.Model == PedHash.Michael)
                                                                                    {
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 2, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 3, 29, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 4, 25, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 5, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 6, 18, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 8, 23, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 9, 1, 0, 0);
                                                                                    }
                                                                                    // Trevor's branch uses the same slot list as
                                                                                    // Michael's and the same values except at slot 4,
                                                                                    // which gets 14, slot 6, which gets 1, and slot 8,
                                                                                    // which gets 6.
                                                                                    if (Game.Player.Character.Model == PedHash.Trevor)
                                                                                    {
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 2, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 3, 29, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 4, 14, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 5, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 6, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 8, 6, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 9, 1, 0, 0);
                                                                                    }
                                                                                    // After the outfit is set, a 1000 ms wait lets it
                                                                                    // apply before the player leaves the van. Control
                                                                                    // comes back after another 1000 ms.
                                                                                    Script.Wait(1000);
                                                                                    Game.Player.Character.Task.LeaveVehicle(vehicle, true);
                                                                                    Script.Wait(1000);
                                                                                    Game.Player.CanControlCharacter = true;
                                                                                    // The van is unlocked, unfrozen and made vulnerable
                                                                                    // again here, for the first time since delivery,
                                                                                    // because the crew stage below needs the player to
                                                                                    // drive it. From here on it can move, and the crew
                                                                                    // and bank checks measure distance to their own
                                                                                    // fixed points rather than to the van.
                                                                                    vehicle.LockStatus = VehicleLockStatus.Unlocked;
                                                                                    vehicle.FreezePosition = false;
                                                                                    vehicle.IsInvincible = false;
                                                                                    // The player is made invincible and ignored by
                                                                                    // police for the crew and bank stages. Both settings
                                                                                    // are reset when the heist ends.
                                                                                    Game.Player.Character.IsInvincible = true;
                                                                                    // Invincibility and the police setting are switched
                                                                                    // on together here and switched off together at the
                                                                                    // end of the bank scene. Both changes are to the
                                                                                    // player's settings and do not touch the crew.
                                                                                    Game.Player.IgnoredByPolice = true;
                                                                                    // The crew references are cleared first, so the null
                                                                                    // checks in the final cleanup only touch peds
                                                                                    // created in this run. Only the two members who are
                                                                                    // not the player get assigned below.
                                                                                    Franklin = null;
                                                                                    Trevor = null;
                                                                                    Michael = null;
                                                                                    Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                                                                    GTA.UI.Notify("~b~Job: ~w~Looks like we're all ready to begin the heist. Go and pick up your crew and head to the bank.", false);
                                                                                    // Crew stage. The two characters who are not the
                                                                                    // player are spawned at the pickup point, dressed to
                                                                                    // match, armed, invincible and not targetable.
                                                                                    black = true;
                                                                                    // Each branch spawns the two characters the player
                                                                                    // is not, at two points about one unit apart near
                                                                                    // the crew pickup point. The ped at the first point
                                                                                    // gets the assault rifle and faces heading 13. The
                                                                                    // ped at the second gets the pump shotgun and faces
                                                                                    // 219.
                                                                                    if (Game.Player.Character.Model == PedHash.Michael)
                                                                                    {
                                                                                        Ped p11 = World.CreatePed(PedHash.Franklin, new Vector3(3804, 4454, 4));
                                                                                        p11.Heading = 13;
                                                                                        Ped p12 = World.CreatePed(PedHash.Trevor, new Vector3(3803, 4455, 4));
                                                                                        p12.Heading = 219;
                                                                                        // Only the two crew fields for the spawned pair are
                                                                                        // set. The third stays null from the reset above.
                                                                                        // The cleanup at the bank tests each field for null,
                                                                                        // and the seat and task code below picks fields by
                                                                                        // the player's model.
                                                                                        Franklin = p11;
                                                                                        Trevor = p12;
                                                                                        p12.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
                                                                                        p11.Weapons.Give(WeaponHash.AssaultRifle, 9999, true, true);
                                                                                        // Each crew member is invincible and cannot be
                                                                                        // targeted, and no loop in the crew or bank stages
                                                                                        // checks whether a crew member is alive.
                                                                                        p11.IsInvincible = true;
                                                                                        p11.CanBeTargetted = false;
                                                                                        p11.AddBlip();
                                                                                        p11.CurrentBlip.Color = BlipColor.Green;
                                                                                        // Small short-range green blips mark the crew near
                                                                                        // the player without crowding the map.
                                                                                        p11.CurrentBlip.Scale = 0.52f;
                                                                                        p11.CurrentBlip.IsShortRange = true;
                                                                                        p12.IsInvincible = true;
                                                                                        p12.CanBeTargetted = false;
                                                                                        p12.AddBlip();
                                                                                        p12.CurrentBlip.Color = BlipColor.Green;
                                                                                        p12.CurrentBlip.Scale = 0.52f;
                                                                                        p12.CurrentBlip.IsShortRange = true;
                                                                                        // BlockPermanentEvents and AlwaysKeepTask keep the
                                                                                        // crew on their scripted tasks and stop them
                                                                                        // reacting to ambient events.
                                                                                        p12.BlockPermanentEvents = true;
                                                                                        p12.AlwaysKeepTask = true;
                                                                                        p11.BlockPermanentEvents = true;
                                                                                        p11.AlwaysKeepTask = true;
                                                                                        // The crew's clothing uses the same native given by
                                                                                        // hash. p12 gets the values that Trevor gets in the
                                                                                        // player branch, so Trevor as a crew member looks as
                                                                                        // he does when he is the player.
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p12, 2, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p12, 3, 29, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p12, 4, 14, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p12, 5, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p12, 6, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p12, 8, 6, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p12, 9, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p11, 2, 0, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p11, 3, 23, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p11, 4, 16, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p11, 5, 2, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p11, 6, 17, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p11, 8, 4, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p11, 9, 6, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p11, 11, 3, 0, 0);
                                                                                    }
                                                                                    // With Trevor as the player, the crew fields
                                                                                    // Franklin and Michael are set and Trevor stays
                                                                                    // null. The seat and task code below chooses the
                                                                                    // crew by the same model test.
                                                                                    if (Game.Player.Character.Model == PedHash.Trevor)
                                                                                    {
                                                                                        Ped p13 = World.CreatePed(PedHash.Franklin, new Vector3(3804, 4454, 4));
                                                                                        p13.Heading = 13;
                                                                                        Ped p14 = World.CreatePed(PedHash.Michael, new Vector3(3803, 4455, 4));
                                                                                        p14.Heading = 219;
                                                                                        Franklin = p13;
                                                                                        Michael = p14;
                                                                                        p13.Weapons.Give(WeaponHash.AssaultRifle, 9999, true, true);
                                                                                        p14.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
                                                                                        p14.BlockPermanentEvents = true;
                                                                                        p13.BlockPermanentEvents = true;
                                                                                        p14.AlwaysKeepTask = true;
                                                                                        p13.AlwaysKeepTask = true;
                                                                                        p13.IsInvincible = true;
                                                                                        p13.CanBeTargetted = false;
                                                                                        p13.AddBlip();
                                                                                        p13.CurrentBlip.Color = BlipColor.Green;
                                                                                        p13.CurrentBlip.Scale = 0.52f;
                                                                                        p13.CurrentBlip.IsShortRange = true;
                                                                                        p14.IsInvincible = true;
                                                                                        p14.CanBeTargetted = false;
                                                                                        p14.AddBlip();
                                                                                        p14.CurrentBlip.Color = BlipColor.Green;
                                                                                        p14.CurrentBlip.Scale = 0.52f;
                                                                                        p14.CurrentBlip.IsShortRange = true;
                                                                                        // p14 gets the values that Michael gets in the
                                                                                        // player branch.
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p14, 2, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p14, 3, 29, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p14, 4, 25, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p14, 5, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p14, 6, 18, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p14, 8, 23, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p14, 9, 1, 0, 0);
                                                                                    }
                                                                                    // With Franklin as the player, Michael and Trevor
                                                                                    // are spawned. Michael takes the first point and the
                                                                                    // rifle, and Trevor the second point and the
                                                                                    // shotgun.
                                                                                    if (Game.Player.Character.Model == PedHash.Franklin)
                                                                                    {
                                                                                        Ped p15 = World.CreatePed(PedHash.Michael, new Vector3(3804, 4454, 4));
                                                                                        p15.Heading = 13;
                                                                                        Ped p16 = World.CreatePed(PedHash.Trevor, new Vector3(3803, 4455, 4));
                                                                                        p16.Heading = 219;
                                                                                        Michael = p15;
                                                                                        Trevor = p16;
                                                                                        p16.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
                                                                                        p15.Weapons.Give(WeaponHash.AssaultRifle, 9999, true, true);
                                                                                        p16.BlockPermanentEvents = true;
                                                                                        p15.BlockPermanentEvents = true;
                                                                                        p16.AlwaysKeepTask = true;
                                                                                        p15.AlwaysKeepTask = true;
                                                                                        p15.IsInvincible = true;
                                                                                        p15.CanBeTargetted = false;
                                                                                        p15.AddBlip();
                                                                                        p15.CurrentBlip.Color = BlipColor.Green;
                                                                                        p15.CurrentBlip.Scale = 0.52f;
                                                                                        p15.CurrentBlip.IsShortRange = true;
                                                                                        p16.IsInvincible = true;
                                                                                        p16.CanBeTargetted = false;
                                                                                        p16.AddBlip();
                                                                                        p16.CurrentBlip.Color = BlipColor.Green;
                                                                                        p16.CurrentBlip.Scale = 0.52f;
                                                                                        p16.CurrentBlip.IsShortRange = true;
                                                                                        // p16 gets Trevor's values and p15 Michael's, the
                                                                                        // same sets those characters get when they are the
                                                                                        // player.
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p16, 2, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p16, 3, 29, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p16, 4, 14, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p16, 5, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p16, 6, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p16, 8, 6, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p16, 9, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p15, 2, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p15, 3, 29, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p15, 4, 25, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p15, 5, 1, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p15, 6, 18, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p15, 8, 23, 0, 0);
                                                                                        Function.Call((Hash)0x262B14F48D29DE80, p15, 9, 1, 0, 0);
                                                                                    }
                                                                                    // blip2 is reused from the equipment stage as the
                                                                                    // crew pickup marker. It was removed there, so it is
                                                                                    // assigned a new blip here.
                                                                                    blip2 = World.CreateBlip(new Vector3(3803, 4461, 4));
                                                                                    blip2.Color = BlipColor.Green;
                                                                                    blip2.Name = "Heist Crew";
                                                                                    blip2.ShowRoute = true;
                                                                                    // The crew loop waits for the player to be in the
                                                                                    // van. Leaving the van drops control back here,
                                                                                    // where the prompt to get in is shown. Driving the
                                                                                    // van again resumes the pickup checks.
                                                                                    while (black == true)
                                                                                    {
                                                                                        TickWhile();
                                                                                        Script.Wait(5);
                                                                                        if (Game.Player.Character.CurrentVehicle != vehicle)
                                                                                        {
                                                                                            GTA.UI.ShowSubtitle("Get in the ~g~van.", 5000);
                                                                                        }
                                                                                        // Pickup checks run only while the player drives the
                                                                                        // van, so the crew is collected only by van.
                                                                                        while(Game.Player.Character.CurrentVehicle == vehicle)
                                                                                        {
                                                                                            TickWhile();
                                                                                            Script.Wait(5);
                                                                                            // Beyond 7 units the prompt asks for the crew;
                                                                                            // within 7 the pickup fires. At exactly 7 neither
                                                                                            // branch runs.
                                                                                            if (Game.Player.Character.Position.DistanceTo(new Vector3(3803, 4461, 4)) > 7)
                                                                                            {
                                                                                                GTA.UI.ShowSubtitle("Pick up the ~b~crew.", 5000);
                                                                                            }
                                                                                            if (Game.Player.Character.Position.DistanceTo(new Vector3(3803, 4461, 4)) < 7)
                                                                                            {
                                                                                                // On arrival the crew blip is removed and each crew
                                                                                                // member gets an enter task for a rear seat. The
                                                                                                // code moves on without waiting for them to board,
                                                                                                // so the bank blip appears at once.
                                                                                                if (blip2.Exists())
                                                                                                {
                                                                                                    blip2.Remove();
                                                                                                }
                                                                                                // The seats are given by model. The two crew members
                                                                                                // get the right and left rear seats, and the player
                                                                                                // keeps the driver seat.
                                                                                                if (Game.Player.Character.Model == PedHash.Michael)
                                                                                                {
                                                                                                    Trevor.Task.EnterVehicle(vehicle, VehicleSeat.RightRear);
                                                                                                    Franklin.Task.EnterVehicle(vehicle, VehicleSeat.LeftRear);
                                                                                                }
                                                                                                if (Game.Player.Character.Model == PedHash.Trevor)
                                                                                                {
                                                                                                    Michael.Task.EnterVehicle(vehicle, VehicleSeat.RightRear);
                                                                                                    Franklin.Task.EnterVehicle(vehicle, VehicleSeat.LeftRear);
                                                                                                }
                                                                                                if (Game.Player.Character.Model == PedHash.Franklin)
                                                                                                {
                                                                                                    Trevor.Task.EnterVehicle(vehicle, VehicleSeat.RightRear);
                                                                                                    Michael.Task.EnterVehicle(vehicle, VehicleSeat.LeftRear);
                                                                                                }
                                                                                                // black is raised again for the drive to the bank.
                                                                                                // blip2 is reused a third time, now as the bank
                                                                                                // marker.
                                                                                                black = true;
                                                                                                blip2 = World.CreateBlip(new Vector3(-126, 6464, 31));
                                                                                                blip2.Color = BlipColor.Yellow;
                                                                                                blip2.Name = "Paleto Bay Bank";
                                                                                                blip2.ShowRoute = true;
                                                                                                // The bank lobby is cleared within 30 units before
                                                                                                // the five hostages are spawned. The hostages then
                                                                                                // stand where the crew's later aim and shoot tasks
                                                                                                // expect them.
                                                                                                Ped[] peds8 = World.GetNearbyPeds(new Vector3(-110, 6470, 31), 30);
                                                                                                for (int i = 0; i < peds8.Length; i++)
                                                                                                {
                                                                                                    peds8[i].Delete();
                                                                                                }
                                                                                                // p17 to p21 stand within about five units of each
                                                                                                // other inside the cleared lobby. p18 and p19 are
                                                                                                // the ones the crew later shoot at and aim at. All
                                                                                                // five are told to cower.
                                                                                                Ped p17 = World.CreatePed((PedHash)826475330, new Vector3(-110, 6470, 31));
                                                                                                p17.Heading = 135;
                                                                                                Ped p18 = World.CreatePed((PedHash)2120901815, new Vector3(-112, 6471, 31));
                                                                                                p18.Heading = 135;
                                                                                                Ped p19 = World.CreatePed((PedHash)3064628686, new Vector3(-112, 6469, 31));
                                                                                                p19.Heading = 327;
                                                                                                Ped p20 = World.CreatePed((PedHash)377976310, new Vector3(-113, 6469, 31));
                                                                                                p20.Heading = 307;
                                                                                                Ped p21 = World.CreatePed((PedHash)2908022696, new Vector3(-114, 6468, 31));
                                                                                                p21.Heading = 309;
                                                                                                // The hostages keep their tasks and ignore events,
                                                                                                // so they stay in place until told to cower.
                                                                                                p17.AlwaysKeepTask = true;
                                                                                                p17.BlockPermanentEvents = true;
                                                                                                p18.AlwaysKeepTask = true;
                                                                                                p18.BlockPermanentEvents = true;
                                                                                                p19.AlwaysKeepTask = true;
                                                                                                p19.BlockPermanentEvents = true;
                                                                                                p20.AlwaysKeepTask = true;
                                                                                                p20.BlockPermanentEvents = true;
                                                                                                p21.AlwaysKeepTask = true;
                                                                                                p21.BlockPermanentEvents = true;
                                                                                                // This loop runs the drive to the bank. It does not
                                                                                                // check whether the player or the crew are in the
                                                                                                // van: arrival is tested by the player's distance to
                                                                                                // the bank point alone.
                                                                                                while (black == true)
                                                                                                {
                                                                                                    TickWhile();
                                                                                                    Script.Wait(5);
                                                                                                    // The prompt shows beyond 7 units and the marker
                                                                                                    // within 40, so between 7 and 40 both are visible.
                                                                                                    // The marker uses the same ground-height calculation
                                                                                                    // as at the drop-off.
                                                                                                    if (Game.Player.Character.Position.DistanceTo(new Vector3(-126, 6464, 31)) > 7)
                                                                                                    {
                                                                                                        GTA.UI.ShowSubtitle("Drive to ~y~Paleto Bay Bank.", 5000);
                                                                                                    }
                                                                                                    if (Game.Player.Character.Position.DistanceTo(new Vector3(-126, 6464, 31)) < 40)
                                                                                                    {
                                                                                                        Vector3 pos = Game.Player.Character.Position;
                                                                                                        pos.Z = (Game.Player.Character.Position.Z - Game.Player.Character.HeightAboveGround);
                                                                                                        World.DrawMarker(MarkerType.VerticalCylinder, new Vector3(-126, 6464, pos.Z), new Vector3(0, 0, 0), new Vector3(0, 0, 0), new Vector3(0.5f, 0.5f, 0.5f), Color.Yellow, false, true, 2, false, "", "", false);
                                                                                                    }
                                                                                                    if (Game.Player.Character.Position.DistanceTo(new Vector3(-126, 6464, 31)) < 7)
                                                                                                    {
                                                                                                        // Speed is set to 0 before everyone leaves the van,
                                                                                                        // so the leave tasks are not started from a moving
                                                                                                        // van.
                                                                                                        if (Game.Player.Character.CurrentVehicle != null)
                                                                                                        {
                                                                                                            Game.Player.Character.CurrentVehicle.Speed = 0;
                                                                                                        }
                                                                                                        if (blip2.Exists())
                                                                                                        {
                                                                                                            blip2.Remove();
                                                                                                        }
                                                                                                        // The player is told to leave the van. The crew get
                                                                                                        // a leave task and then a GoTo toward the door area.
                                                                                                        // The target points are the same in all three model
                                                                                                        // branches; only the characters differ.
                                                                                                        Game.Player.Character.Task.LeaveVehicle();
                                                                                                        // In every branch, the crew member in the right rear
                                                                                                        // seat goes to -114, 6462 and the one in the left
                                                                                                        // rear goes to -112, 6459.
                                                                                                        if (Game.Player.Character.Model == PedHash.Michael)
                                                                                                        {
                                                                                                            Trevor.Task.LeaveVehicle();
                                                                                                            Franklin.Task.LeaveVehicle();
                                                                                                            Trevor.Task.GoTo(new Vector3(-114, 6462, 31));
                                                                                                            Franklin.Task.GoTo(new Vector3(-112, 6459, 31));
                                                                                                        }
                                                                                                        if (Game.Player.Character.Model == PedHash.Trevor)
                                                                                                        {
                                                                                                            Michael.Task.LeaveVehicle();
                                                                                                            Franklin.Task.LeaveVehicle();
                                                                                                            Michael.Task.GoTo(new Vector3(-114, 6462, 31));
                                                                                                            Franklin.Task.GoTo(new Vector3(-112, 6459, 31));
                                                                                                        }
                                                                                                        if (Game.Player.Character.Model == PedHash.Franklin)
                                                                                                        {
                                                                                                            Trevor.Task.LeaveVehicle();
                                                                                                            Michael.Task.LeaveVehicle();
                                                                                                            Trevor.Task.GoTo(new Vector3(-114, 6462, 31));
                                                                                                            Michael.Task.GoTo(new Vector3(-112, 6459, 31));
                                                                                                        }
                                                                                                        // black is raised for the bank entry loop. Each of
                                                                                                        // the last stages sets it true before its own loop,
                                                                                                        // while the loop of the stage before is still
                                                                                                        // running around it.
                                                                                                        black = true;
                                                                                                        while (black == true)
                                                                                                        {
                                                                                                            TickWhile();
                                                                                                            Script.Wait(5);
                                                                                                            // The door point -114, 6459 lies about 13 units from
                                                                                                            // the bank blip point -126, 6464. Arriving at the
                                                                                                            // bank blip therefore does not start the entry scene
                                                                                                            // by itself.
                                                                                                            if (Game.Player.Character.Position.DistanceTo(new Vector3(-114, 6459, 31)) > 10)
                                                                                                            {
                                                                                                                GTA.UI.ShowSubtitle("Enter the ~y~bank.", 5000);
                                                                                                            }
                                                                                                            // The entry scene fires once the player is within 10
                                                                                                            // units of the bank door point.
                                                                                                            if (Game.Player.Character.Position.DistanceTo(new Vector3(-114, 6459, 31)) < 10)
                                                                                                            {
                                                                                                                // In each branch, the crew member from the right
                                                                                                                // rear seat walks to -105, 6472, where the alarm
                                                                                                                // plays and the welding starts. The one from the
                                                                                                                // left rear seat moves to -113, 6466 near the
                                                                                                                // hostages to shoot and aim.
                                                                                                                if (Game.Player.Character.Model == PedHash.Michael)
                                                                                                                {
                                                                                                                    Trevor.Task.GoTo(new Vector3(-105, 6472, 31));
                                                                                                                    Franklin.Task.GoTo(new Vector3(-113, 6466, 31));
                                                                                                                    // The 500 ms pauses let the crew member start
                                                                                                                    // moving, fire at p18, then stop and keep aiming at
                                                                                                                    // p19. The aim uses a duration of -1.
                                                                                                                    Script.Wait(500);
                                                                                                                    Franklin.Task.ShootAt(p18);
                                                                                                                    Script.Wait(500);
                                                                                                                    // ClearAllImmediately drops the shooting task at
                                                                                                                    // once, so the aim task takes over without waiting
                                                                                                                    // for the shot to end.
                                                                                                                    Franklin.Task.ClearAllImmediately();
                                                                                                                    Franklin.Task.AimAt(p19, -1);
                                                                                                                }
                                                                                                                if (Game.Player.Character.Model == PedHash.Trevor)
                                                                                                                {
                                                                                                                    Michael.Task.GoTo(new Vector3(-105, 6472, 31));
                                                                                                                    Franklin.Task.GoTo(new Vector3(-113, 6466, 31));
                                                                                                                    Script.Wait(500);
                                                                                                                    Franklin.Task.ShootAt(p18);
                                                                                                                    Script.Wait(500);
                                                                                                                    Franklin.Task.ClearAllImmediately();
                                                                                                                    Franklin.Task.AimAt(p19, -1);
                                                                                                                }
                                                                                                                if (Game.Player.Character.Model == PedHash.Franklin)
                                                                                                                {
                                                                                                                    Trevor.Task.GoTo(new Vector3(-105, 6472, 31));
                                                                                                                    Michael.Task.GoTo(new Vector3(-113, 6466, 31));
                                                                                                                    Script.Wait(500);
                                                                                                                    Michael.Task.ShootAt(p18);
                                                                                                                    Script.Wait(500);
                                                                                                                    Michael.Task.ClearAllImmediately();
                                                                                                                    Michael.Task.AimAt(p19, -1);
                                                                                                                }
                                                                                                                // All hostages cower with a duration of -1 after the
                                                                                                                // shot.
                                                                                                                p17.Task.Cower(-1);
                                                                                                                p18.Task.Cower(-1);
                                                                                                                p19.Task.Cower(-1);
                                                                                                                p20.Task.Cower(-1);
                                                                                                                p21.Task.Cower(-1);
                                                                                                                // The alarm sound banks are requested here so they
                                                                                                                // have a chance to load before a sound ID is taken
                                                                                                                // and played. The Wait(1000) that follows gives them
                                                                                                                // that time. If the wait is removed, the bell may
                                                                                                                // not play.
                                                                                                                Function.Call<bool>(Hash.REQUEST_SCRIPT_AUDIO_BANK, "Alarms", 0, -1);
                                                                                                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "DLC_HEIST_FLEECA_SOUNDSET", 0, -1);
                                                                                                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "DLC_HEIST_AIRCRAFT_CARRIER_ALARM", 0, -1);
                                                                                                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "ALARMS_SOUNDSET", 0, -1);
                                                                                                                Function.Call<bool>(Hash.REQUEST_SCRIPT_AUDIO_BANK, "alarm_klaxon_07", 0, -1);
                                                                                                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "DLC_Hei_ACC_Klaxon", 0, -1);
                                                                                                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "DLC_Hei_ACC_Klaxon_B", 0, -1);
                                                                                                                Function.Call<bool>(Hash.REQUEST_AMBIENT_AUDIO_BANK, "DLC_HEIST_AIRCRAFT_CARRIER_ALARM_HOLD", 0, -1);
                                                                                                                Script.Wait(1000);
                                                                                                                // Starts at -1 as a "no sound" value. It is
                                                                                                                // overwritten at once by a fresh ID from
                                                                                                                // GET_SOUND_ID. STOP_SOUND and RELEASE_SOUND_ID
                                                                                                                // below must use this same ID.
                                                                                                                Alarm_Sound2 = -1;
                                                                                                                Alarm_Sound2 = Function.Call<int>(Hash.GET_SOUND_ID, new InputArgument[0]);
                                                                                                                // The bell plays from -105, 6472, 31, the spot the
                                                                                                                // crew member from the right rear seat was sent to.
                                                                                                                // It uses the sound ID taken just above, so it can
                                                                                                                // be stopped below.
                                                                                                                Function.Call(Hash.PLAY_SOUND_FROM_COORD, Alarm_Sound2, "Burglar_Bell", -105, 6472, 31, "Generic_Alarms", 0, 0, 0);
                                                                                                                // The crew member sent to the far point runs a
                                                                                                                // welding scenario for the vault scene.
                                                                                                                if (Game.Player.Character.Model == PedHash.Michael)
                                                                                                                {
                                                                                                                    // StartScenario is issued about two seconds after
                                                                                                                    // this crew member's GoTo order, counting the 500,
                                                                                                                    // 500 and 1000 ms waits in between.
                                                                                                                    Trevor.Task.StartScenario("WORLD_HUMAN_WELDING");
                                                                                                                }
                                                                                                                if (Game.Player.Character.Model == PedHash.Trevor)
                                                                                                                {
                                                                                                                    Michael.Task.StartScenario("WORLD_HUMAN_WELDING");
                                                                                                                }
                                                                                                                if (Game.Player.Character.Model == PedHash.Franklin)
                                                                                                                {
                                                                                                                    Trevor.Task.StartScenario("WORLD_HUMAN_WELDING");
                                                                                                                }
                                                                                                                black = true;
                                                                                                                // This last loop runs only one pass. After one
                                                                                                                // subtitle, a 1000 ms wait and the cleanup, the
                                                                                                                // method returns, which ends the mission on the
                                                                                                                // success path.
                                                                                                                while (black == true)
                                                                                                                {
                                                                                                                    TickWhile();
                                                                                                                    Script.Wait(5);
                                                                                                                    GTA.UI.ShowSubtitle("Control the ~y~crowd.", 5000);
                                                                                                                    Script.Wait(1000);
                                                                                                                    // The alarm rings for about one second: one subtitle
                                                                                                                    // frame, then Wait(1000). It is then stopped and its
                                                                                                                    // ID is released. Releasing the ID hands the sound
                                                                                                                    // slot back to the game, so repeated runs do not
                                                                                                                    // keep slots they no longer use.
                                                                                                                    Function.Call(Hash.STOP_SOUND, Alarm_Sound2);
                                                                                                                    Function.Call(Hash.RELEASE_SOUND_ID, Alarm_Sound2);
                                                                                                                    // The lobby peds and the crew are deleted, blips
                                                                                                                    // first. The crew references are checked for null
                                                                                                                    // because only two of the three are set in a run.
                                                                                                                    Ped[] peds9 = World.GetNearbyPeds(new Vector3(-110, 6470, 31), 30);
                                                                                                                    for (int i = 0; i < peds9.Length; i++)
                                                                                                                    {
                                                                                                                        peds9[i].Delete();
                                                                                                                    }
                                                                                                                    if (Trevor != null)
                                                                                                                    {
                                                                                                                        if (Trevor.CurrentBlip.Exists())
                                                                                                                        {
                                                                                                                            Trevor.CurrentBlip.Remove();
                                                                                                                        }
                                                                                                                        // The crew blip is removed before the ped is
                                                                                                                        // deleted, so no blip is left on the map for a
                                                                                                                        // deleted ped.
                                                                                                                        Trevor.Delete();
                                                                                                                    }
                                                                                                                    if (Michael != null)
                                                                                                                    {
                                                                                                                        if (Michael.CurrentBlip.Exists())
                                                                                                                        {
                                                                                                                            Michael.CurrentBlip.Remove();
                                                                                                                        }
                                                                                                                        Michael.Delete();
                                                                                                                    }
                                                                                                                    if (Franklin != null)
                                                                                                                    {
                                                                                                                        if (Franklin.CurrentBlip.Exists())
                                                                                                                        {
                                                                                                                            Franklin.CurrentBlip.Remove();
                                                                                                                        }
                                                                                                                        Franklin.Delete();
                                                                                                                    }
                                                                                                                    // The player's own outfit is put back from the
                                                                                                                    // outfitdraw values saved before the crew stage.
                                                                                                                    // Each slot 0 to 12 gets its saved drawable, with 0
                                                                                                                    // for the last two arguments.
                                                                                                                    Game.Player.Character.SetDefaultClothes();
                                                                                                                    // The handle is read again rather than reusing the
                                                                                                                    // earlier value, so the restore targets whatever ped
                                                                                                                    // the player controls now.
                                                                                                                    id = Game.Player.Character.Handle;
                                                                                                                    // The restore passes the handle read just above,
                                                                                                                    // where the outfit calls for the heist passed the
                                                                                                                    // ped object. Each call passes the handle, the slot,
                                                                                                                    // the saved drawable and two zeros.
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 0, outfitdraw0, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 1, outfitdraw1, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 2, outfitdraw2, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 3, outfitdraw3, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 4, outfitdraw4, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 5, outfitdraw5, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 6, outfitdraw6, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 7, outfitdraw7, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 8, outfitdraw8, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 9, outfitdraw9, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 10, outfitdraw10, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 11, outfitdraw11, 0, 0);
                                                                                                                    Function.Call((Hash)0x262B14F48D29DE80, id, 12, outfitdraw12, 0, 0);
                                                                                                                    // Invincibility and the police setting, both
                                                                                                                    // switched on after the weapons hand-over, are
                                                                                                                    // switched off here.
                                                                                                                    Game.Player.Character.IsInvincible = false;
                                                                                                                    Game.Player.IgnoredByPolice = false;
                                                                                                                    // Every flag and Globals.progress are cleared and the
                                                                                                                    // method returns: the wanted-level stage loops read no
                                                                                                                    // flag, so a break would leave them running.
                                                                                                                    Globals.progress = 0;
                                                                                                                    black = false;
                                                                                                                    black2 = false;
                                                                                                                    black3 = false;
                                                                                                                    return;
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
                                                    }
                                                    // This runs in the equipment carry-back loop after
                                                    // the wanted-level loops exit. It shows the van blip
                                                    // and the delivery prompt again while the player is
                                                    // more than 7 units away.
                                                    if (Game.Player.Character.Position.DistanceTo(new Vector3(2055, 3178, 44)) > 7)
                                                    {
                                                        // The van blip is brought back if it is missing,
                                                        // with the same name, colour and route as when it
                                                        // was first added for this stage.
                                                        if (vehicle.CurrentBlip.Exists() == false)
                                                        {
                                                            vehicle.AddBlip();
                                                            vehicle.CurrentBlip.Name = "Drop Off";
                                                            vehicle.CurrentBlip.Color = BlipColor.Yellow;
                                                            vehicle.CurrentBlip.ShowRoute = true;
                                                        }
                                                        // This prompt names the equipment. The weapons stage
                                                        // shows its own delivery prompt inside its
                                                        // not-wanted loop.
                                                        GTA.UI.ShowSubtitle("Deliver the ~g~equipment ~w~to ~y~the van.", 5000);
                                                    }
                                                    // On death during the equipment carry-back, the
                                                    // guard and van blips are removed. Progress is reset
                                                    // and the Grapeseed site is cleaned as on the other
                                                    // failure paths.
                                                    if (Game.Player.IsDead)
                                                    {
                                                        if (p.CurrentBlip.Exists())
                                                        {
                                                            p.CurrentBlip.Remove();
                                                        }
                                                        if (p2.CurrentBlip.Exists())
                                                        {
                                                            p2.CurrentBlip.Remove();
                                                        }
                                                        if (p3.CurrentBlip.Exists())
                                                        {
                                                            p3.CurrentBlip.Remove();
                                                        }
                                                        if (p4.CurrentBlip.Exists())
                                                        {
                                                            p4.CurrentBlip.Remove();
                                                        }
                                                        if (p5.CurrentBlip.Exists())
                                                        {
                                                            p5.CurrentBlip.Remove();
                                                        }
                                                        if (p6.CurrentBlip.Exists())
                                                        {
                                                            p6.CurrentBlip.Remove();
                                                        }
                                                        if (vehicle.CurrentBlip.Exists())
                                                        {
                                                            vehicle.CurrentBlip.Remove();
                                                        }
                                                        Globals.progress = 0;
                                                        black = false;
                                                        black2 = false;
                                                        black3 = false;
                                                        Ped[] peds5 = World.GetNearbyPeds(new Vector3(2127, 4789, 40), 100);
                                                        for (int i = 0; i < peds5.Length; i++)
                                                        {
                                                            peds5[i].Delete();
                                                        }
                                                        foreach (Vehicle v in World.GetNearbyVehicles(new Vector3(2127, 4789, 40), 30))
                                                        {
                                                            v.Delete();
                                                        }
                                                        // The break leaves the carry-back loop. The bag loop
                                                        // around it then ends because the pickup is gone,
                                                        // and the cleared flags end the loops above.
                                                        break;
                                                    }
                                                    // The carry-back loop yields here at the end of each
                                                    // pass, after the wanted loops, the blip and prompt
                                                    // check and the death check.
                                                    TickWhile();
                                                    Script.Wait(5);
                                                }
                                            }
                                        }
                                    }
                                }
                                // A bag that failed to spawn leaves nothing to run above, so the outer
                                // loop yields to the game on its own.
                                TickWhile();
                                Script.Wait(5);
                            }
                        }
                    }
                }
            }
        }
    }
}
