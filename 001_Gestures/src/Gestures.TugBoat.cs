/*
 * Runs a smuggling job as one long blocking method. It announces the job, picks one of two spawn
 * sides and a random y coordinate, then spawns a boat with two coke pickups, an armed captain and
 * four armed guards around it. The job then moves through three nested polling loops (approach the
 * boat, lose the wanted level, reach the dealer), each of which calls TickWhile and Wait on every
 * pass. The fields black and black2 keep the loops alive, and Globals.progress, xy and rng2 hold
 * the job state. Death (the died field) or delivery clears these together, which unwinds every
 * loop, and delivery pays a random sum before sweeping away the spawned entities.
 */
using GTA;
using GTA.Native;
using GTA.Math;
using System;
using System.Linq;
using NativeUI;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Holds the calling script for the whole job, from announcement to payout or death,
        /// because every stage is an in-place loop with Wait calls. After a finished or failed run
        /// Globals.progress is 0, so only one of the two spawn branches runs per call.
        /// </summary>
        public void TugBoat()
        {
            // Each Wait suspends this script for the given milliseconds while the game keeps
            // running, so the intro takes about three seconds before any entity is spawned.
            Wait(1000);
            // Sound id -1 plays the frontend sound without keeping a handle to it; the same
            // pattern is used for every sound in this method.
            Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[4]
            {
      (InputArgument) (-1),
      (InputArgument) "Out_Of_Bounds_Timer",
      (InputArgument) "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS",
      (InputArgument) 1
            });
            // Shows the shard for 5000 ms. The next Wait is only 1000 ms, so the music calls start
            // while the shard is still on screen.
            BigMessageThread.MessageInstance.ShowSimpleShard("Heist", "Steal the drugs from the Tug boat.", 5000);
            Wait(1000);
            // Called by raw hash with the mission-start event name, and the same name goes to a
            // second raw hash one second later. Every reset and the first branch's payout repeat
            // this pair with "RH2A_STOP_TRACK" in the same order.
            Function.Call((Hash)2184674316064724362L, new InputArgument[1]
            {
      (InputArgument) "RH2A_MISSION_START"
            });
            Wait(1000);
            // Second half of the start pair. The stop sequences below keep this order but put only
            // 500 ms between the two calls.
            Function.Call((Hash)8101227722246563600L, new InputArgument[1]
            {
      (InputArgument) "RH2A_MISSION_START"
            });
            // Second intro sound, played directly after the music calls with no pause.
            Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[4]
            {
      (InputArgument) (-1),
      (InputArgument) "CHALLENGE_UNLOCKED",
      (InputArgument) "HUD_AWARDS",
      (InputArgument) 1
            });
            // Text only: the reward it mentions is rolled at delivery, not here.
            UI.Notify("~b~Job: ~w~A Tug Boat has been spotted smuggling drugs in to Los Santos. Steal them for a reward.", false);
            // A new Random is created here, and it is seeded from the clock. Two missions started
            // within the same clock tick can therefore roll the same side and the same y.
            // Next(0, 2) excludes the upper bound, so xy is only ever 0 or 1. Those are exactly
            // the two values the branches below handle.
            Globals.xy = new Random().Next(0, 2);
            // rng2 becomes the y coordinate of the spawn point in whichever branch runs, while x
            // is fixed per branch. RandomNumberBetween gets the bounds -4719.728 and 8851.565, and
            // its result is cast to float at use. With rng2 = 1200 and xy = 0, the boat spawns at
            // (-5014.888, 1200, 0).
            Globals.rng2 = RandomNumberBetween(-4719.728, 8851.565);
            UI.ShowSubtitle("Steal the ~g~drugs ~w~from the ~y~Tug Boat.", 5000);
            // progress = 1 is the gate both spawn branches test. Every reset and the payout set it
            // back to 0, and that is what stops the second branch from running after the first has
            // finished in the same call.
            Globals.progress = 1;
            // black keeps the approach and lose-the-cops loops running. Within this method it is
            // cleared only together with progress; black2 is set later for the delivery loop.
            black = true;
            // Side 0 spawns at x = -5014.888 and side 1 at x = 6909.132. Both use the same y from
            // rng2 and z = 0.
            if (Globals.progress == 1 && Globals.xy == 0)
            {
                Vector3 position = new Vector3((float)-5014.888, (float)Globals.rng2, 0f);
                // Before anything is created, every ped within 50 m of the spawn point is killed
                // and deleted, then every vehicle there is deleted, so the new boat and crew start
                // in an emptied area.
                Ped[] spawnPeds = World.GetNearbyPeds(position, 50f);
                for (int index = 0; index < spawnPeds.Length; ++index)
                {
                    spawnPeds[index].Kill();
                    spawnPeds[index].Delete();
                }
                foreach (Vehicle vehicle in World.GetNearbyVehicles(position, 50f))
                    vehicle.Delete();
                // The vehicle model is given as a raw hash. Heading 40.1034 is used in both
                // branches, and every offset below is relative to the boat, so it turns with this
                // heading.
                Vehicle tugBoat = World.CreateVehicle((Model)unchecked((VehicleHash)(-2100640717)), position, 40.1034f);
                // Converts a boat-relative offset (0.513 right, 4.623 forward, 1.8507 up) into
                // world coordinates. It is computed once and never refreshed, so the later 5 m
                // test uses this spawn-time point even if the boat moves.
                Vector3 cokePos1 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) 0.51300001144409180,
          (InputArgument) (float) 4.6230001449584961,
          (InputArgument) (float) 1.8506999015808109
                });
                // This blip is removed when the player first reaches the coke or the captain. At
                // payout it is removed again only if it still exists.
                Blip boatBlip = tugBoat.AddBlip();
                // The pickup type is a raw numeric value and the model is prop_coke_block_01; 1000
                // is passed as the pickup value. cokePickup1 and cokePickup2 are not read again in
                // this method.
                Pickup cokePickup1 = World.CreatePickup((PickupType)738282662, cokePos1, new Model("prop_coke_block_01"), 1000);
                // Same right and up offsets as the first block but 2.6 m further back (4.623 -
                // 2.023), so the two blocks sit in a line along the boat.
                Vector3 cokePos2 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) 0.51300001144409180,
          (InputArgument) (float) 2.0230000019073486,
          (InputArgument) (float) 1.8506999015808109
                });
                Pickup cokePickup2 = World.CreatePickup((PickupType)738282662, cokePos2, new Model("prop_coke_block_01"), 1000);
                // One relationship group hash is looked up here and assigned to the captain and
                // all four guards.
                int hostileGroup = Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
        (InputArgument) "HATES_PLAYER"
                });
                // The captain and the guards share one ped model hash, heading 312.3239 and health
                // 100. The captain is created at the boat origin and then placed straight into the
                // driver seat.
                Ped captain = World.CreatePed((Model)unchecked((PedHash)(-1176698112)), position);
                captain.Heading = (float)312.3239;
                captain.Health = 100;
                // GET_HASH_KEY turns the weapon name into the hash cast to WeaponHash. The ped
                // gets 9999 rounds with equipNow true.
                captain.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
          (InputArgument) "weapon_heavypistol"
                }), 9999, true, false);
                // Puts the captain into the group hashed above; the same call follows each guard.
                Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, new InputArgument[2] {
          (InputArgument) captain,
          (InputArgument) hostileGroup
                });
                // The approach tests below measure distance to captain.Position, so the 30 m
                // trigger follows the captain, and with him the boat he is in, rather than the
                // spawn point.
                captain.SetIntoVehicle(tugBoat, VehicleSeat.Driver);
                // Guard offsets are also boat-relative. Their z values run from about 1.8 to 5.1
                // m, so the guards stand at different heights on the boat.
                Vector3 guardPos1 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) 3.5039999485015869,
          (InputArgument) (float) -2.1889998912811279,
          (InputArgument) (float) 5.0883002281188965
                });
                Ped guard1 = World.CreatePed((Model)unchecked((PedHash)(-1176698112)), guardPos1);
                guard1.Heading = (float)312.3239;
                guard1.Health = 100;
                guard1.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
          (InputArgument) "weapon_heavypistol"
                }), 9999, true, false);
                Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, new InputArgument[2] {
          (InputArgument) guard1,
          (InputArgument) hostileGroup
                });
                Vector3 guardPos2 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) -3.0199999809265137,
          (InputArgument) (float) 3.619,
          (InputArgument) (float) 4.3556003570556641
                });
                Ped guard2 = World.CreatePed((Model)unchecked((PedHash)(-1176698112)), guardPos2);
                guard2.Heading = (float)312.3239;
                guard2.Health = 100;
                guard2.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
          (InputArgument) "weapon_heavypistol"
                }), 9999, true, false);
                Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, new InputArgument[2] {
          (InputArgument) guard2,
          (InputArgument) hostileGroup
                });
                Vector3 guardPos3 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) 2.9700000286102295,
          (InputArgument) (float) -4.3919997215270996,
          (InputArgument) (float) 3.5494000911712646
                });
                Ped guard3 = World.CreatePed((Model)unchecked((PedHash)(-1176698112)), guardPos3);
                guard3.Heading = (float)312.3239;
                guard3.Health = 100;
                guard3.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
          (InputArgument) "weapon_heavypistol"
                }), 9999, true, false);
                Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, new InputArgument[2] {
          (InputArgument) guard3,
          (InputArgument) hostileGroup
                });
                // The fourth guard is the lowest, at 1.8296 m up, close to the 1.8507 m height of
                // the coke blocks.
                Vector3 guardPos4 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) 3.0859999656677246,
          (InputArgument) (float) 1.0329999923706055,
          (InputArgument) (float) 1.8296
                });
                Ped guard4 = World.CreatePed((Model)unchecked((PedHash)(-1176698112)), guardPos4);
                guard4.Heading = (float)312.3239;
                guard4.Health = 100;
                guard4.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
          (InputArgument) "weapon_heavypistol"
                }), 9999, true, false);
                Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, new InputArgument[2] {
          (InputArgument) guard4,
          (InputArgument) hostileGroup
                });
                // Approach stage. Each pass calls TickWhile, yields 5 ms, then samples four
                // distances from the player's current position: under 30 m and under 1 m to the
                // captain, and under 5 m to each stored coke point.
                while (black)
                {
                    TickWhile();
                    Wait(5);
                    // All four flags are computed before the death check, so they hold this pass's
                    // positions for every test below.
                    bool nearBoat = Game.Player.Character.Position.DistanceTo(captain.Position) < 30f;
                    bool nearCoke1 = Game.Player.Character.Position.DistanceTo(cokePos1) < 5f;
                    bool nearCoke2 = Game.Player.Character.Position.DistanceTo(cokePos2) < 5f;
                    bool atCaptain = Game.Player.Character.Position.DistanceTo(captain.Position) < 1f;
                    // Death reset, repeated in every stage of this branch. It stops the music with
                    // the same two hashes as the intro, passes both event names to a third hash,
                    // zeroes progress, rng2 and xy, and clears both loop flags. It then kills and
                    // deletes peds and deletes vehicles within 50 m of the spawn point. The break
                    // leaves this loop, and because black is already false, any enclosing loop
                    // also ends at its next check.
                    if (died && Globals.progress == 1)
                    {
                        Function.Call((Hash)2184674316064724362L, new InputArgument[1] {
              (InputArgument) "RH2A_STOP_TRACK"
                        });
                        // 500 ms between the two stop calls, half the gap used at the start.
                        Wait(500);
                        Function.Call((Hash)8101227722246563600L, new InputArgument[1] {
              (InputArgument) "RH2A_STOP_TRACK"
                        });
                        Function.Call((Hash)6563900810404773285L, new InputArgument[1] {
              (InputArgument) "RH2A_MISSION_START"
                        });
                        Function.Call((Hash)6563900810404773285L, new InputArgument[1] {
              (InputArgument) "RH2A_STOP_TRACK"
                        });
                        // Zeroing progress here is what makes the xy == 1 branch skip after this
                        // branch returns.
                        Globals.progress = 0;
                        Globals.rng2 = 0;
                        Globals.xy = 0;
                        black2 = false;
                        black = false;
                        // The sweep is centred on the spawn point, not on where the boat is now,
                        // so a boat that has moved more than 50 m away is left in the world.
                        Ped[] nearbyPeds = World.GetNearbyPeds(position, 50f);
                        for (int index = 0; index < nearbyPeds.Length; ++index)
                        {
                            nearbyPeds[index].Kill();
                            nearbyPeds[index].Delete();
                        }
                        foreach (Entity entity in World.GetNearbyVehicles(position, 50f))
                            entity.Delete();
                        break;
                    }
                    // Within 30 m of the captain the subtitle is shown again on every pass.
                    // Nothing advances until one of the closer tests below passes.
                    if (nearBoat)
                    {
                        UI.ShowSubtitle("Steal the ~g~coke ~w~from the ~y~Tug boat.", 5000);
                        // Same reset as at the top of this loop, checked again in the same pass
                        // before the closer tests run.
                        if (died && Globals.progress == 1)
                        {
                            Function.Call((Hash)2184674316064724362L, new InputArgument[1] {
                (InputArgument) "RH2A_STOP_TRACK"
                            });
                            Wait(500);
                            Function.Call((Hash)8101227722246563600L, new InputArgument[1] {
                (InputArgument) "RH2A_STOP_TRACK"
                            });
                            Function.Call((Hash)6563900810404773285L, new InputArgument[1] {
                (InputArgument) "RH2A_MISSION_START"
                            });
                            Function.Call((Hash)6563900810404773285L, new InputArgument[1] {
                (InputArgument) "RH2A_STOP_TRACK"
                            });
                            Globals.progress = 0;
                            Globals.rng2 = 0;
                            Globals.xy = 0;
                            black2 = false;
                            black = false;
                            Ped[] nearbyPeds = World.GetNearbyPeds(position, 50f);
                            for (int index = 0; index < nearbyPeds.Length; ++index)
                            {
                                nearbyPeds[index].Kill();
                                nearbyPeds[index].Delete();
                            }
                            foreach (Entity entity in World.GetNearbyVehicles(position, 50f))
                                entity.Delete();
                            break;
                        }
                        // Any one of three tests advances the job: the player within 5 m of either
                        // coke point, or within 1 m of the captain. With bool operands, |
                        // evaluates all sides, which changes nothing here because the flags are
                        // already computed.
                        if (nearCoke1 | nearCoke2 | atCaptain)
                        {
                            boatBlip.Remove();
                            // Turns police attention back on for the player, raises the cap to 5,
                            // and then sets 2 stars.
                            Game.Player.IgnoredByPolice = false;
                            Game.MaxWantedLevel = 5;
                            Game.Player.WantedLevel = 2;
                            UI.ShowSubtitle("Lose the Cops.", 5000);
                            // Lose-the-cops stage. It shares black with the approach loop, so a
                            // reset here ends both loops.
                            while (black)
                            {
                                TickWhile();
                                if (died && Globals.progress == 1)
                                {
                                    Function.Call((Hash)2184674316064724362L, new InputArgument[1]
                                    {
                    (InputArgument) "RH2A_STOP_TRACK"
                                    });
                                    Wait(500);
                                    Function.Call((Hash)8101227722246563600L, new InputArgument[1]
                                    {
                    (InputArgument) "RH2A_STOP_TRACK"
                                    });
                                    Function.Call((Hash)6563900810404773285L, new InputArgument[1]
                                    {
                    (InputArgument) "RH2A_MISSION_START"
                                    });
                                    Function.Call((Hash)6563900810404773285L, new InputArgument[1]
                                    {
                    (InputArgument) "RH2A_STOP_TRACK"
                                    });
                                    Globals.progress = 0;
                                    Globals.rng2 = 0;
                                    Globals.xy = 0;
                                    black2 = false;
                                    black = false;
                                    Ped[] nearbyPeds = World.GetNearbyPeds(position, 50f);
                                    for (int index = 0; index < nearbyPeds.Length; ++index)
                                    {
                                        nearbyPeds[index].Kill();
                                        nearbyPeds[index].Delete();
                                    }
                                    foreach (Entity entity in World.GetNearbyVehicles(position, 50f))
                                        entity.Delete();
                                    break;
                                }
                                // The wanted level is read after the yield, so a level that
                                // dropped during the 5 ms wait is seen in this same pass.
                                Wait(5);
                                // Entered at most once per run. The block creates the dealer and
                                // then stays in the delivery loop, and within this method black2
                                // is cleared only together with black, so this loop ends right
                                // after.
                                if (Game.Player.WantedLevel < 1)
                                {
                                    // Request(10) asks the game to load the van model with a 10 ms
                                    // timeout; CreateVehicle is called whether or not loading
                                    // finished.
                                    Model model = new Model(VehicleHash.Burrito3);
                                    model.Request(10);
                                    // The van, the dealer and the blip use fixed world
                                    // coordinates, so the drop-off is the same for both spawn
                                    // sides. The blip sits on the van's spawn point, not on the
                                    // dealer.
                                    Vehicle dealerCar = World.CreateVehicle(model, new Vector3((float)1204.9897, (float)-1265.8969726562500, (float)35.1249), (float)204.3881);
                                    Ped dealer = World.CreatePed((Model)unchecked((PedHash)(-1427838341)), new Vector3((float)1207.3319091796875, (float)-1267.9300537109375, (float)35.2267));
                                    dealer.Heading = (float)171.8208;
                                    // Invincibility covers the whole handover and is lifted only
                                    // after the 30-second wait that follows payment.
                                    dealer.IsInvincible = true;
                                    Blip dropOffBlip = World.CreateBlip(new Vector3((float)1204.9897, (float)-1265.8969726562500, (float)35.1249));
                                    dropOffBlip.Color = BlipColor.Yellow;
                                    dropOffBlip.Name = "Coke drop off";
                                    // ShowRoute draws a GPS route to the drop-off blip, which is
                                    // removed at payout.
                                    dropOffBlip.ShowRoute = true;
                                    // These two flags keep the dealer on his scripted tasks
                                    // instead of reacting to events around him.
                                    dealer.AlwaysKeepTask = true;
                                    dealer.BlockPermanentEvents = true;
                                    // Set just before its loop. The reset and the payout each
                                    // clear it together with black.
                                    black2 = true;
                                    while (black2)
                                    {
                                        TickWhile();
                                        // Sampled before the yield, so the 3 m test uses the
                                        // player's position from before this pass's Wait.
                                        bool atDealer = Game.Player.Character.Position.DistanceTo(dealer.Position) < 3f;
                                        Wait(5);
                                        // Reissued with a 5000 ms duration on every pass, so the
                                        // subtitle stays on screen for the whole delivery stage.
                                        UI.ShowSubtitle("Deliver the ~b~coke ~w~to the ~y~drop off.", 5000);
                                        if (died && Globals.progress == 1)
                                        {
                                            Function.Call((Hash)2184674316064724362L, new InputArgument[1]
                                            {
                        (InputArgument) "RH2A_STOP_TRACK"
                                            });
                                            Wait(500);
                                            Function.Call((Hash)8101227722246563600L, new InputArgument[1]
                                            {
                        (InputArgument) "RH2A_STOP_TRACK"
                                            });
                                            Function.Call((Hash)6563900810404773285L, new InputArgument[1]
                                            {
                        (InputArgument) "RH2A_MISSION_START"
                                            });
                                            Function.Call((Hash)6563900810404773285L, new InputArgument[1]
                                            {
                        (InputArgument) "RH2A_STOP_TRACK"
                                            });
                                            Globals.progress = 0;
                                            Globals.rng2 = 0;
                                            Globals.xy = 0;
                                            black2 = false;
                                            black = false;
                                            Ped[] nearbyPeds = World.GetNearbyPeds(position, 50f);
                                            for (int index = 0; index < nearbyPeds.Length; ++index)
                                            {
                                                nearbyPeds[index].Kill();
                                                nearbyPeds[index].Delete();
                                            }
                                            foreach (Entity entity in World.GetNearbyVehicles(position, 50f))
                                                entity.Delete();
                                            break;
                                        }
                                        if (atDealer)
                                        {
                                            // Deletes peds within 150 m and vehicles within 20 m
                                            // of two fixed points that match neither the spawn nor
                                            // the drop-off coordinates.
                                            Ped[] nearbyPeds = World.GetNearbyPeds(new Vector3(3629f, 3758f, 28f), 150f);
                                            Random rewardRandom;
                                            for (int index = 0; index < nearbyPeds.Length; ++index)
                                                nearbyPeds[index].Delete();
                                            foreach (Entity entity in World.GetNearbyVehicles(new Vector3(3617f, 3732f, 28f), 20f))
                                                entity.Delete();
                                            // Exists() guards the removal, since the blip is
                                            // normally already gone from when the player first
                                            // reached the coke or the captain.
                                            if (boatBlip.Exists())
                                                boatBlip.Remove();
                                            Wait(50);
                                            Function.Call((Hash)2184674316064724362L, new InputArgument[1] {
                        (InputArgument) "RH2A_STOP_TRACK"
                                            });
                                            Wait(500);
                                            Function.Call((Hash)8101227722246563600L, new InputArgument[1] {
                        (InputArgument) "RH2A_STOP_TRACK"
                                            });
                                            Function.Call((Hash)6563900810404773285L, new InputArgument[1] {
                        (InputArgument) "RH2A_MISSION_START"
                                            });
                                            Function.Call((Hash)6563900810404773285L, new InputArgument[1] {
                        (InputArgument) "RH2A_STOP_TRACK"
                                            });
                                            // RemoveBag runs before the handover. Both peds then
                                            // play the same mp_common clip for 2000 ms, and the
                                            // Wait(2000) holds until it ends.
                                            RemoveBag();
                                            dealer.Task.PlayAnimation("mp_common", "givetake2_a", 1f, 2000, true, 1f);
                                            Game.Player.Character.Task.PlayAnimation("mp_common", "givetake2_a", 1f, 2000, true, 1f);
                                            Wait(2000);
                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[4] {
                        (InputArgument) (-1),
                        (InputArgument) "PICKUP_WEAPON_SMOKEGRENADE",
                        (InputArgument) "HUD_FRONTEND_WEAPONS_PICKUPS_SOUNDSET",
                        (InputArgument) 1
                                            });
                                            Wait(1000);
                                            // After the sound and a one-second pause, the dealer
                                            // is tasked into the van's driver seat. The two
                                            // raw-hash calls after it take the dealer with 100,
                                            // and then the dealer, the van, 40 and 447.
                                            dealer.Task.EnterVehicle(dealerCar, VehicleSeat.Driver);
                                            Function.Call(unchecked((Hash)(-5650329060376590909L)), new InputArgument[2] {
                        (InputArgument) dealer,
                        (InputArgument) 100f
                                            });
                                            Function.Call((Hash)5188501456062479616L, new InputArgument[4] {
                        (InputArgument) dealer,
                        (InputArgument) dealerCar,
                        (InputArgument) 40f,
                        (InputArgument) 447
                                            });
                                            rewardRandom = new Random();
                                            // Next(25000, 50000) excludes the upper bound, so the
                                            // reward is 25000 to 49999. For a roll of 31234, the
                                            // notification reads $31234 and that amount is added
                                            // to Game.Player.Money.
                                            int reward = rewardRandom.Next(25000, 50000);
                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[4] {
                        (InputArgument) (-1),
                        (InputArgument) "Mission_Pass_Notify",
                        (InputArgument) "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS",
                        (InputArgument) 1
                                            });
                                            // The shard lasts 5000 ms. The Wait(3000) puts the
                                            // second sound and the notification on screen while it
                                            // is still up.
                                            BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                                            Wait(3000);
                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[4] {
                        (InputArgument) (-1),
                        (InputArgument) "CHALLENGE_UNLOCKED",
                        (InputArgument) "HUD_AWARDS",
                        (InputArgument) 1
                                            });
                                            UI.Notify("~b~Job: ~w~Job complete. $" + reward.ToString() + " has been deposited in to your bank account.", false);
                                            Game.Player.Money += reward;
                                            // progress, xy and rng2 are cleared before the
                                            // 30-second wait, while black and black2 stay true
                                            // until the end of this block.
                                            dropOffBlip.Remove();
                                            Globals.progress = 0;
                                            Globals.xy = 0;
                                            Globals.rng2 = 0;
                                            dropOffBlip.Remove();
                                            Globals.progress = 0;
                                            // The method stays blocked here for 30 seconds while
                                            // the dealer's vehicle tasks run. Only after that is
                                            // he made vulnerable and the area swept.
                                            Wait(30000);
                                            dealer.IsInvincible = false;
                                            // A zero offset from the dealer gives his current
                                            // world position, 30 seconds after he was tasked into
                                            // the van.
                                            Vector3 dealerPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4] {
                        (InputArgument) dealer,
                        (InputArgument) 0f,
                        (InputArgument) 0f,
                        (InputArgument) 0f
                                            });
                                            // Everything within 50 m of the dealer except the
                                            // player and the player's last vehicle is deleted, and
                                            // that includes the dealer and the car. The area
                                            // around the original boat spawn is cleared
                                            // afterwards.
                                            Ped[] pedsNearDealer = World.GetNearbyPeds(dealerPos, 50f);
                                            for (int index = 0; index < pedsNearDealer.Length; ++index)
                                                if (!pedsNearDealer[index].Equals(Game.Player.Character))
                                                    pedsNearDealer[index].Delete();
                                            foreach (Entity entity in World.GetNearbyVehicles(dealerPos, 50f))
                                                if (!entity.Equals(Game.Player.Character.LastVehicle))
                                                    entity.Delete();
                                            // This spawn-area sweep deletes peds without killing
                                            // them first, unlike the resets.
                                            Ped[] pedsNearSpawn = World.GetNearbyPeds(position, 50f);
                                            for (int index = 0; index < pedsNearSpawn.Length; ++index)
                                                pedsNearSpawn[index].Delete();
                                            foreach (Entity entity in World.GetNearbyVehicles(position, 50f))
                                                entity.Delete();
                                            // Clearing both flags ends the delivery loop and then
                                            // the lose-the-cops and approach loops. Progress is
                                            // already 0, so the xy == 1 branch below is skipped.
                                            Globals.progress = 0;
                                            black = false;
                                            black2 = false;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // Mirror of the first branch at x = 6909.132, with the same offsets, crew and
            // drop-off. It differs in three ways: the captain trigger is 5 m instead of 1 m, it
            // makes no music calls on reset or payout, and its resets do not use break.
            if (Globals.progress == 1 && Globals.xy == 1)
            {
                // With rng2 = -300, the boat spawns at (6909.132, -300, 0), about 11924 m east of
                // the first side's x of -5014.888.
                Vector3 position = new Vector3((float)6909.132, (float)Globals.rng2, 0f);
                Ped[] spawnPeds = World.GetNearbyPeds(position, 50f);
                for (int index = 0; index < spawnPeds.Length; ++index)
                {
                    spawnPeds[index].Kill();
                    spawnPeds[index].Delete();
                }
                foreach (Vehicle vehicle in World.GetNearbyVehicles(position, 50f))
                    vehicle.Delete();
                // Same model hash and heading as the first branch, so the offsets below land on
                // the same spots of the boat.
                Vehicle tugBoat = World.CreateVehicle((Model)unchecked((VehicleHash)(-2100640717)), position, 40.1034f);
                Vector3 cokePos1 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) 0.51300001144409180,
          (InputArgument) (float) 4.6230001449584961,
          (InputArgument) (float) 1.8506999015808109
                });
                Blip boatBlip = tugBoat.AddBlip();
                Pickup cokePickup1 = World.CreatePickup((PickupType)738282662, cokePos1, new Model("prop_coke_block_01"), 1000);
                Vector3 cokePos2 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) 0.51300001144409180,
          (InputArgument) (float) 2.0230000019073486,
          (InputArgument) (float) 1.8506999015808109
                });
                Pickup cokePickup2 = World.CreatePickup((PickupType)738282662, cokePos2, new Model("prop_coke_block_01"), 1000);
                // Looked up once and shared by the captain and the four guards, as in the first
                // branch.
                int hostileGroup = Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
        (InputArgument) "HATES_PLAYER"
                });
                Ped captain = World.CreatePed((Model)unchecked((PedHash)(-1176698112)), position);
                captain.Heading = (float)312.3239;
                captain.Health = 100;
                captain.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
          (InputArgument) "weapon_heavypistol"
                }), 9999, true, false);
                Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, new InputArgument[2] {
          (InputArgument) captain,
          (InputArgument) hostileGroup
                });
                // As before, the approach tests measure to the captain, so they follow him in the
                // driver seat.
                captain.SetIntoVehicle(tugBoat, VehicleSeat.Driver);
                Vector3 guardPos1 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) 3.5039999485015869,
          (InputArgument) (float) -2.1889998912811279,
          (InputArgument) (float) 5.0883002281188965
                });
                Ped guard1 = World.CreatePed((Model)unchecked((PedHash)(-1176698112)), guardPos1);
                guard1.Heading = (float)312.3239;
                guard1.Health = 100;
                guard1.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
          (InputArgument) "weapon_heavypistol"
                }), 9999, true, false);
                Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, new InputArgument[2] {
          (InputArgument) guard1,
          (InputArgument) hostileGroup
                });
                Vector3 guardPos2 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) -3.0199999809265137,
          (InputArgument) (float) 3.619,
          (InputArgument) (float) 4.3556003570556641
                });
                Ped guard2 = World.CreatePed((Model)unchecked((PedHash)(-1176698112)), guardPos2);
                guard2.Heading = (float)312.3239;
                guard2.Health = 100;
                guard2.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
          (InputArgument) "weapon_heavypistol"
                }), 9999, true, false);
                Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, new InputArgument[2] {
          (InputArgument) guard2,
          (InputArgument) hostileGroup
                });
                Vector3 guardPos3 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) 2.9700000286102295,
          (InputArgument) (float) -4.3919997215270996,
          (InputArgument) (float) 3.5494000911712646
                });
                Ped guard3 = World.CreatePed((Model)unchecked((PedHash)(-1176698112)), guardPos3);
                guard3.Heading = (float)312.3239;
                guard3.Health = 100;
                guard3.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
          (InputArgument) "weapon_heavypistol"
                }), 9999, true, false);
                Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, new InputArgument[2] {
          (InputArgument) guard3,
          (InputArgument) hostileGroup
                });
                Vector3 guardPos4 = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4]
                {
          (InputArgument) tugBoat,
          (InputArgument) (float) 3.0859999656677246,
          (InputArgument) (float) 1.0329999923706055,
          (InputArgument) (float) 1.8296
                });
                Ped guard4 = World.CreatePed((Model)unchecked((PedHash)(-1176698112)), guardPos4);
                guard4.Heading = (float)312.3239;
                guard4.Health = 100;
                guard4.Weapons.Give((WeaponHash)Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[1] {
          (InputArgument) "weapon_heavypistol"
                }), 9999, true, false);
                Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, new InputArgument[2] {
          (InputArgument) guard4,
          (InputArgument) hostileGroup
                });
                // This loop yields before TickWhile, the reverse of the first branch's order.
                while (black)
                {
                    Wait(5);
                    TickWhile();
                    bool nearBoat = Game.Player.Character.Position.DistanceTo(captain.Position) < 30f;
                    bool nearCoke1 = Game.Player.Character.Position.DistanceTo(cokePos1) < 5f;
                    bool nearCoke2 = Game.Player.Character.Position.DistanceTo(cokePos2) < 5f;
                    // The captain trigger here is 5 m, the same radius as the coke points.
                    bool atCaptain = Game.Player.Character.Position.DistanceTo(captain.Position) < 5f;
                    // Without a break, the rest of the pass still runs after this reset. Progress
                    // is now 0, so the nested death checks stay false, and any inner while (black)
                    // exits at once. The outer loop ends at its next condition check.
                    if (died && Globals.progress == 1)
                    {
                        Globals.progress = 0;
                        Globals.rng2 = 0;
                        Globals.xy = 0;
                        black2 = false;
                        black = false;
                        // The sweep is centred on the spawn point with a 50 m radius, as in the
                        // first branch.
                        Ped[] nearbyPeds = World.GetNearbyPeds(position, 50f);
                        for (int index = 0; index < nearbyPeds.Length; ++index)
                        {
                            nearbyPeds[index].Kill();
                            nearbyPeds[index].Delete();
                        }
                        foreach (Entity entity in World.GetNearbyVehicles(position, 50f))
                            entity.Delete();
                    }
                    if (nearBoat)
                    {
                        UI.ShowSubtitle("Steal the ~g~coke ~w~from the ~y~Tug boat.", 5000);
                        // The progress == 1 guard keeps this from repeating a reset already done
                        // at the top of this pass.
                        if (died && Globals.progress == 1)
                        {
                            Globals.progress = 0;
                            Globals.rng2 = 0;
                            Globals.xy = 0;
                            black2 = false;
                            black = false;
                            Ped[] nearbyPeds = World.GetNearbyPeds(position, 50f);
                            for (int index = 0; index < nearbyPeds.Length; ++index)
                            {
                                nearbyPeds[index].Kill();
                                nearbyPeds[index].Delete();
                            }
                            foreach (Entity entity in World.GetNearbyVehicles(position, 50f))
                                entity.Delete();
                        }
                        // Same advance rule as the first branch, but with the 5 m captain radius
                        // computed above.
                        if (nearCoke1 | nearCoke2 | atCaptain)
                        {
                            boatBlip.Remove();
                            Game.Player.IgnoredByPolice = false;
                            Game.MaxWantedLevel = 5;
                            Game.Player.WantedLevel = 2;
                            UI.ShowSubtitle("Lose the Cops.", 5000);
                            // Shares black with the approach loop, so clearing it in any nested
                            // reset ends both loops.
                            while (black)
                            {
                                TickWhile();
                                // Clears the job state and sweeps the spawn area; no music calls
                                // are made.
                                if (died && Globals.progress == 1)
                                {
                                    Globals.progress = 0;
                                    Globals.rng2 = 0;
                                    Globals.xy = 0;
                                    black2 = false;
                                    black = false;
                                    Ped[] nearbyPeds = World.GetNearbyPeds(position, 50f);
                                    for (int index = 0; index < nearbyPeds.Length; ++index)
                                    {
                                        nearbyPeds[index].Kill();
                                        nearbyPeds[index].Delete();
                                    }
                                    foreach (Entity entity in World.GetNearbyVehicles(position, 50f))
                                        entity.Delete();
                                }
                                Wait(5);
                                // This wanted check is skipped in an iteration where the death
                                // reset has just fired.
                                if (black && Game.Player.WantedLevel < 1)
                                {
                                    Model model = new Model(VehicleHash.Burrito3);
                                    model.Request(10);
                                    // The drop-off coordinates are identical to the first branch.
                                    Vehicle dealerCar = World.CreateVehicle(model, new Vector3((float)1204.9897, (float)-1265.8969726562500, (float)35.1249), (float)204.3881);
                                    Ped dealer = World.CreatePed((Model)unchecked((PedHash)(-1427838341)), new Vector3((float)1207.3319091796875, (float)-1267.9300537109375, (float)35.2267));
                                    dealer.Heading = (float)171.8208;
                                    dealer.IsInvincible = true;
                                    Blip dropOffBlip = World.CreateBlip(new Vector3((float)1204.9897, (float)-1265.8969726562500, (float)35.1249));
                                    dropOffBlip.Color = BlipColor.Yellow;
                                    dropOffBlip.Name = "Coke drop off";
                                    dropOffBlip.ShowRoute = true;
                                    dealer.AlwaysKeepTask = true;
                                    dealer.BlockPermanentEvents = true;
                                    // Set just before its loop, as in the first branch, and
                                    // cleared only together with black.
                                    black2 = true;
                                    while (black2)
                                    {
                                        TickWhile();
                                        bool atDealer = Game.Player.Character.Position.DistanceTo(dealer.Position) < 3f;
                                        Wait(5);
                                        UI.ShowSubtitle("Deliver the ~b~coke ~w~to the ~y~drop off.", 5000);
                                        // After this reset black2 is false, so the delivery loop
                                        // ends at its next condition check.
                                        if (died && Globals.progress == 1)
                                        {
                                            Globals.progress = 0;
                                            Globals.rng2 = 0;
                                            Globals.xy = 0;
                                            black2 = false;
                                            black = false;
                                            Ped[] nearbyPeds = World.GetNearbyPeds(position, 50f);
                                            for (int index = 0; index < nearbyPeds.Length; ++index)
                                            {
                                                nearbyPeds[index].Kill();
                                                nearbyPeds[index].Delete();
                                            }
                                            foreach (Entity entity in World.GetNearbyVehicles(position, 50f))
                                                entity.Delete();
                                        }
                                        if (atDealer)
                                        {
                                            // Same two fixed-point sweeps as in the first branch's
                                            // payout.
                                            Ped[] nearbyPeds = World.GetNearbyPeds(new Vector3(3629f, 3758f, 28f), 150f);
                                            Random rewardRandom;
                                            for (int index = 0; index < nearbyPeds.Length; ++index)
                                                nearbyPeds[index].Delete();
                                            foreach (Entity entity in World.GetNearbyVehicles(new Vector3(3617f, 3732f, 28f), 20f))
                                                entity.Delete();
                                            if (boatBlip.Exists())
                                                boatBlip.Remove();
                                            Wait(50);
                                            // This payout goes straight to RemoveBag and the
                                            // handover, with none of the stop calls the first
                                            // branch makes here.
                                            RemoveBag();
                                            dealer.Task.PlayAnimation("mp_common", "givetake2_a", 1f, 2000, true, 1f);
                                            Game.Player.Character.Task.PlayAnimation("mp_common", "givetake2_a", 1f, 2000, true, 1f);
                                            Wait(2000);
                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[4] {
                        (InputArgument) (-1),
                        (InputArgument) "PICKUP_WEAPON_SMOKEGRENADE",
                        (InputArgument) "HUD_FRONTEND_WEAPONS_PICKUPS_SOUNDSET",
                        (InputArgument) 1
                                            });
                                            Wait(1000);
                                            dealer.Task.EnterVehicle(dealerCar, VehicleSeat.Driver);
                                            Function.Call(unchecked((Hash)(-5650329060376590909L)), new InputArgument[2] {
                        (InputArgument) dealer,
                        (InputArgument) 100f
                                            });
                                            Function.Call((Hash)5188501456062479616L, new InputArgument[4] {
                        (InputArgument) dealer,
                        (InputArgument) dealerCar,
                        (InputArgument) 40f,
                        (InputArgument) 447
                                            });
                                            rewardRandom = new Random();
                                            // The reward is 25000 to 49999, drawn from a new
                                            // clock-seeded Random.
                                            int reward = rewardRandom.Next(25000, 50000);
                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[4] {
                        (InputArgument) (-1),
                        (InputArgument) "Mission_Pass_Notify",
                        (InputArgument) "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS",
                        (InputArgument) 1
                                            });
                                            BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                                            Wait(3000);
                                            Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[4] {
                        (InputArgument) (-1),
                        (InputArgument) "CHALLENGE_UNLOCKED",
                        (InputArgument) "HUD_AWARDS",
                        (InputArgument) 1
                                            });
                                            UI.Notify("~b~Job: ~w~Job complete. $" + reward.ToString() + " has been deposited in to your bank account.", false);
                                            // The reward is added directly to Game.Player.Money
                                            // after the notification.
                                            Game.Player.Money += reward;
                                            dropOffBlip.Remove();
                                            Globals.progress = 0;
                                            Globals.xy = 0;
                                            Globals.rng2 = 0;
                                            dropOffBlip.Remove();
                                            Globals.progress = 0;
                                            // Blocks for 30 seconds before lifting the dealer's
                                            // invincibility and sweeping around him.
                                            Wait(30000);
                                            dealer.IsInvincible = false;
                                            Vector3 dealerPos = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[4] {
                        (InputArgument) dealer,
                        (InputArgument) 0f,
                        (InputArgument) 0f,
                        (InputArgument) 0f
                                            });
                                            Ped[] pedsNearDealer = World.GetNearbyPeds(dealerPos, 50f);
                                            for (int index = 0; index < pedsNearDealer.Length; ++index)
                                                if (!pedsNearDealer[index].Equals(Game.Player.Character))
                                                    pedsNearDealer[index].Delete();
                                            foreach (Entity entity in World.GetNearbyVehicles(dealerPos, 50f))
                                                if (!entity.Equals(Game.Player.Character.LastVehicle))
                                                    entity.Delete();
                                            // The spawn-area sweep uses the position captured at
                                            // spawn and deletes without killing first.
                                            Ped[] pedsNearSpawn = World.GetNearbyPeds(position, 50f);
                                            for (int index = 0; index < pedsNearSpawn.Length; ++index)
                                                pedsNearSpawn[index].Delete();
                                            foreach (Entity entity in World.GetNearbyVehicles(position, 50f))
                                                entity.Delete();
                                            // Clears both loop flags; progress is already 0. The
                                            // three loops unwind and the method returns.
                                            Globals.progress = 0;
                                            black = false;
                                            black2 = false;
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
