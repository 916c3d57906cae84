/*
 * Runs one randomly chosen smuggler-takedown job from start to payout, blocking the calling script
 * with Script.Wait throughout. After an intro sound, shard and start music cue, the value from
 * GetRandomTakedown selects a boat, helicopter or plane branch. Each branch spawns a red-blipped
 * vehicle with a driver, gives that driver a task, and then loops on the shared flag black. A
 * player death while the target is still driveable stops the music, resets Globals.progress and
 * wipes everything within 20 units of the target. A pass needs Globals.progress to be 1 and the
 * target to be undriveable, and it pays out before a narrower cleanup.
 */
using System;
using GTA;
using GTA.Math;
using NativeUI;
using GTA.Native;
using System.Collections.Generic;
using System.Drawing;

namespace Gestures
{
	public partial class Gestures : Script

	{
		
		/// <summary>
		/// Returns only after the chosen branch's loop breaks, or right after the intro if the
		/// random value is not 1, 2 or 4, since no other value has a branch.
		/// </summary>
		public void Takedowns()
		{
			// The one-second pauses space out the intro sound, shard and music so they play in
			// sequence rather than in the same frame.
			Script.Wait(1000);
			GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, new GTA.Native.InputArgument[]
{
						-1,
						"Out_Of_Bounds_Timer",
						"DLC_HEISTS_GENERAL_FRONTEND_SOUNDS",
						1
});
			BigMessageThread.MessageInstance.ShowSimpleShard("Sabotage", "Destroy smuggler vehicles transporting goods.", 5000);
			Script.Wait(1000);
			// The start cue is prepared and then triggered a second later; both outcome paths
			// later cancel this same "OJDA5_START" event.
			GTA.Native.Function.Call(GTA.Native.Hash.PREPARE_MUSIC_EVENT, new GTA.Native.InputArgument[]
			{
				"OJDA5_START"
			});
			Script.Wait(1000);
			GTA.Native.Function.Call(GTA.Native.Hash.TRIGGER_MUSIC_EVENT, new GTA.Native.InputArgument[]
			{
				"OJDA5_START"
			});
			// Only 1, 2 and 4 are handled below; the three ifs test different values, so at most
			// one branch runs for a given result.
			int takedownno = GetRandomTakedown();
			if (takedownno == 1)
			{
				// Speedboat
				System.Random rnd = new System.Random();
				// Random.Next excludes its upper bound, so x falls in -3703..3702 and is used as
				// the Y coordinate, while X stays fixed at -3775 and the height near zero. For
				// example, x = 1200 gives (-3775, 1200, -0.4648).
				var x = rnd.Next(-3703, 3703);
				Model mdl = new Model("Toro");
				mdl.Request(10);
				Vehicle Annikhilator = World.CreateVehicle(mdl, new Vector3(-3775, x, -0.4648f), 185.2789f);
				// Blocks until the game reports that the vehicle exists, polling every 100 ms with
				// no limit, so a spawn that never appears holds the script here.
				while (!Annikhilator.Exists()) { Wait(100); }
				Annikhilator.AddBlip();
				Annikhilator.CurrentBlip.Color = BlipColor.Red;
				Annikhilator.CurrentBlip.Name = "Enemy Boat";
				Annikhilator.CurrentBlip.ShowRoute = true;
				Annikhilator.CurrentBlip.Sprite = BlipSprite.Boat;
				Annikhilator.CurrentBlip.Color = BlipColor.Red;
				// The driver is created inside the vehicle so the wander task below has both a ped
				// and its vehicle.
				Ped dodo = Annikhilator.CreatePedOnSeat(VehicleSeat.Driver, "csb_ramp_mex");
				while (!dodo.Exists()) { Wait(100); }
				dodo.Heading = 10.7814f;
				dodo.Health = 200;
				dodo.Weapons.Give(WeaponHash.MachinePistol, 9999, true, true);
				// The same native hash and 100f argument are applied to the driver right after it
				// spawns in all three branches.
				GTA.Native.Function.Call((GTA.Native.Hash)0xB195FFA8042FC5C3, new GTA.Native.InputArgument[]
					{
				dodo,100f
					});
				// The boat wanders at speed 40; the helicopter branch uses 100 with the same style
				// value 1076631588.
				GTA.Native.Function.Call(GTA.Native.Hash.TASK_VEHICLE_DRIVE_WANDER, new GTA.Native.InputArgument[]
		{
			dodo,
			Annikhilator,
			40f,
			1076631588
		});
				Wait(1000);
				GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, new GTA.Native.InputArgument[]
	{
			-1,
			"CHALLENGE_UNLOCKED",
			"HUD_AWARDS",
			1
	});
				GTA.UI.Notify("~b~Job: ~w~A speed boat has been spotted transporting goods. Take them out.");
				// Every branch uses black as its loop flag; setting it here arms the loop, and
				// both outcomes clear it before breaking.
				black = true;

				while (black == true  )
				{
					// TickWhile runs on every pass, then a 5 ms wait yields to the game so the
					// loop does not stall it.
					TickWhile();
					Script.Wait(5);
					// The death check sits inside this test, so a player death only ends the job
					// while the target is still driveable.
					if (Function.Call<Boolean>(GTA.Native.Hash.IS_VEHICLE_DRIVEABLE, Annikhilator))
                    {
						// Re-shown on every iteration while the target is driveable; the 5000 ms
						// duration keeps it on screen without gaps.
						UI.ShowSubtitle("Destroy the ~r~Toro.", 5000);

						if (Game.Player.IsDead)
						{
							// The stop cue is prepared, given 500 ms, then triggered, after which
							// both the start and stop events are cancelled; the pass path repeats
							// the same order.
							Function.Call(GTA.Native.Hash.PREPARE_MUSIC_EVENT, new GTA.Native.InputArgument[]
							{
								"OJDA_STOP"
							});
							Script.Wait(500);
							Function.Call(GTA.Native.Hash.TRIGGER_MUSIC_EVENT, new GTA.Native.InputArgument[]
						   {
								"OJDA_STOP"
						   });
							Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
							{
									 "OJDA5_START"
							});
							Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
							{
									"OJDA_STOP"
							});
							// Progress is reset to 0 on both outcomes, so neither leaves the pass
							// value of 1 behind.
							Globals.progress = 0;
							// An offset of (0, 0, 0) from the entity gives the target's own world
							// position, which is the centre of the 20-unit sweep.
							Vector3 location = Function.Call<Vector3>(GTA.Native.Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new GTA.Native.InputArgument[]
							{
									Annikhilator,
									0,
									0,
									0
							});
							// Every ped within 20 units is killed and deleted, the driver
							// included; the player is not excluded here, unlike in the pass
							// cleanup.
							Ped[] nearbyPeds = GTA.World.GetNearbyPeds(location, 20f);
							for (int i = 0; i < nearbyPeds.Length; i++)
							{
								nearbyPeds[i].Kill();
								nearbyPeds[i].Delete();
							}
							// All vehicles within 20 units are deleted, the target included, with
							// no exception for the player's vehicles.
							Vehicle[] nearbyVehicles = World.GetNearbyVehicles(location, 20f);
							foreach (Vehicle vehicle in nearbyVehicles)
							{
								vehicle.Delete();
							}
							black = false;
							// Both flags are cleared on death; clearing black ends the while
							// condition, and break exits at once.
							black2 = false;
							break;
						}


					}
					// Passing needs both conditions: progress equal to 1 and the target no longer
					// driveable. If the target is wrecked but progress holds any other value, the
					// loop keeps running with neither branch taken.
					if ((Globals.progress == 1) && !Function.Call<Boolean>(GTA.Native.Hash.IS_VEHICLE_DRIVEABLE, Annikhilator))
					{
						Function.Call(GTA.Native.Hash.PREPARE_MUSIC_EVENT, new GTA.Native.InputArgument[]
						{
								"OJDA_STOP"
						});
						Script.Wait(500);
						Function.Call(GTA.Native.Hash.TRIGGER_MUSIC_EVENT, new GTA.Native.InputArgument[]
					   {
								"OJDA_STOP"
					   });
						Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
						{
								 "OJDA5_START"
						});
						Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
						{
								"OJDA_STOP"
						});
						// The blip is removed before the delays, so the destroyed target leaves
						// the map while the pass messages play.
						if (Annikhilator.CurrentBlip.Exists())
						{
							Annikhilator.CurrentBlip.Remove();
						}
						// Clearing black and the break below both end the loop, but the rest of
						// this block runs first.
						black = false;
						// From here the payout sequence takes about 12 seconds: 5 s before the
						// shard, 4 s before the notification and 3 s before cleanup.
						Wait(5000);
						GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, new GTA.Native.InputArgument[]
				{
						-1,
						"Mission_Pass_Notify",
						"DLC_HEISTS_GENERAL_FRONTEND_SOUNDS",
						1
				});
						BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
						Wait(4000);
						GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, new GTA.Native.InputArgument[]
				{
						-1,
						"CHALLENGE_UNLOCKED",
						"HUD_AWARDS",
						1
				});
						GTA.UI.Notify("~b~Job: ~w~Job complete. $2500 has been deposited in to your bank account.");
						// The boat pays $2500 and, unlike the other two branches, leaves
						// Globals.rivalno unchanged.
						Game.Player.Money+=2500;
						Globals.progress = 0;
						Wait(3000);
						Vector3 location2 = Function.Call<Vector3>(GTA.Native.Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new GTA.Native.InputArgument[]
							{
									Annikhilator,
									0,
									0,
									0
							});
						// The pass cleanup deletes nearby peds without killing them first, and it
						// skips the player character.
						Ped[] nearbyPeds = GTA.World.GetNearbyPeds(location2, 20f);
						for (int i = 0; i < nearbyPeds.Length; i++)
						{
							if (nearbyPeds[i] != Game.Player.Character) nearbyPeds[i].Delete();
						}
						Vehicle[] nearbyVehicles = World.GetNearbyVehicles(location2, 20f);
						foreach (Vehicle vehicle in nearbyVehicles)
						{
							// A vehicle survives only if it is the player's last vehicle or the
							// one the player is sitting in; every other vehicle within 20 units,
							// the wreck included, is deleted.
							if (vehicle != Game.Player.LastVehicle && !Game.Player.Character.IsInVehicle(vehicle)) vehicle.Delete();
						}
						break;
					}
				}
			}

			 if (takedownno == 2)
			{
				// Helicopter
				System.Random rnd = new System.Random();
				// x falls in -3314..-2948 and y in -3663..6714, with the height fixed at 240.66,
				// so the helicopter appears in a narrow north-south strip. For example, x = -3000
				// and y = 500 give (-3000, 500, 240.6604).
				var x = rnd.Next(-3314, -2947);
				var y = rnd.Next(-3663, 6715);
				Model mdl = new Model("Buzzard");
				mdl.Request(10);
				Vehicle Buzz = World.CreateVehicle(mdl, new Vector3(x, y, 240.6604f), 104.2951f);
				while (!Buzz.Exists()) { Wait(100); }
				Buzz.AddBlip();
				Buzz.CurrentBlip.Color = BlipColor.Red;
				Buzz.CurrentBlip.Name = "Enemy Helicopter";
				Buzz.CurrentBlip.ShowRoute = true;
				Buzz.CurrentBlip.Sprite = BlipSprite.EnemyHeliSpin;
				Buzz.CurrentBlip.Color = BlipColor.Red;
				Ped dodo = Buzz.CreatePedOnSeat(VehicleSeat.Driver, "csb_ramp_mex");
				while (!dodo.Exists()) { Wait(100); }
				GTA.Native.Function.Call((GTA.Native.Hash)0xB195FFA8042FC5C3, new GTA.Native.InputArgument[]
					{
				dodo,100f
					});
				// The helicopter wanders faster than the boat, at speed 100 instead of 40, with
				// the same style value.
				GTA.Native.Function.Call(GTA.Native.Hash.TASK_VEHICLE_DRIVE_WANDER, new GTA.Native.InputArgument[]
		{
			dodo,
			Buzz,
			100f,
			1076631588
		});
				// This branch waits two seconds before the job notification; the boat branch waits
				// one.
				Wait(2000);
				GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, new GTA.Native.InputArgument[]
	{
			-1,
			"CHALLENGE_UNLOCKED",
			"HUD_AWARDS",
			1
	});
				GTA.UI.Notify("~b~Job: ~w~A helicopter has been spotted transporting goods. Take them out.");
				black = true;

				while (black == true)
				{
					TickWhile();
					Script.Wait(5);
					if (Function.Call<Boolean>(GTA.Native.Hash.IS_VEHICLE_DRIVEABLE, Buzz))
					{
						UI.ShowSubtitle("Destroy the ~r~Buzzard.", 5000);

						if (Game.Player.IsDead)
						{
							Function.Call(GTA.Native.Hash.PREPARE_MUSIC_EVENT, new GTA.Native.InputArgument[]
							{
								"OJDA_STOP"
							});
							Script.Wait(500);
							Function.Call(GTA.Native.Hash.TRIGGER_MUSIC_EVENT, new GTA.Native.InputArgument[]
						   {
								"OJDA_STOP"
						   });
							Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
							{
									 "OJDA5_START"
							});
							Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
							{
									"OJDA_STOP"
							});
							Globals.progress = 0;
							Vector3 location = Function.Call<Vector3>(GTA.Native.Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new GTA.Native.InputArgument[]
							{
									Buzz,
									0,
									0,
									0
							});
							Ped[] nearbyPeds = GTA.World.GetNearbyPeds(location, 20f);
							for (int i = 0; i < nearbyPeds.Length; i++)
							{
								nearbyPeds[i].Kill();
								nearbyPeds[i].Delete();
							}
							Vehicle[] nearbyVehicles = World.GetNearbyVehicles(location, 20f);
							foreach (Vehicle vehicle in nearbyVehicles)
							{
								vehicle.Delete();
							}
							black = false;
							// The death teardown matches the boat branch, clearing both flags
							// before the break.
							black2 = false;
							break;
						}
					}
					if ((Globals.progress == 1) && !Function.Call<Boolean>(GTA.Native.Hash.IS_VEHICLE_DRIVEABLE, Buzz))
					{
						Function.Call(GTA.Native.Hash.PREPARE_MUSIC_EVENT, new GTA.Native.InputArgument[]
						{
								"OJDA_STOP"
						});
						Script.Wait(500);
						Function.Call(GTA.Native.Hash.TRIGGER_MUSIC_EVENT, new GTA.Native.InputArgument[]
					   {
								"OJDA_STOP"
					   });
						Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
						{
								 "OJDA5_START"
						});
						Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
						{
								"OJDA_STOP"
						});
						if (Buzz.CurrentBlip.Exists())
						{
							Buzz.CurrentBlip.Remove();
						}
						black = false;
						Wait(5000);
						GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, new GTA.Native.InputArgument[]
				{
						-1,
						"Mission_Pass_Notify",
						"DLC_HEISTS_GENERAL_FRONTEND_SOUNDS",
						1
				});
						BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
						// rivalno rises by 0.25 per helicopter or plane pass while it is below 4.
						// Because 0.25 is exact in binary, it goes from 0 to exactly 4.0 after 16
						// passes and then stops rising; a start value such as 3.9 would end at
						// 4.15.
						if (Globals.rivalno < 4)
						{
							Globals.rivalno += 0.25;
						}


						Wait(4000);
						GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, new GTA.Native.InputArgument[]
				{
						-1,
						"CHALLENGE_UNLOCKED",
						"HUD_AWARDS",
						1
				});
						GTA.UI.Notify("~b~Job: ~w~Job complete. $5000 has been deposited in to your bank account.");
						Globals.progress = 0;
						// This branch pays $5000, twice the boat reward.
						Game.Player.Money +=5000;
						Wait(3000);
						Vector3 location2 = Function.Call<Vector3>(GTA.Native.Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new GTA.Native.InputArgument[]
							{
									Buzz,
									0,
									0,
									0
							});
						Ped[] nearbyPeds = GTA.World.GetNearbyPeds(location2, 20f);
						for (int i = 0; i < nearbyPeds.Length; i++)
						{
							if (nearbyPeds[i] != Game.Player.Character) nearbyPeds[i].Delete();
						}
						Vehicle[] nearbyVehicles = World.GetNearbyVehicles(location2, 20f);
						foreach (Vehicle vehicle in nearbyVehicles)
						{
							if (vehicle != Game.Player.LastVehicle && !Game.Player.Character.IsInVehicle(vehicle)) vehicle.Delete();
						}
						break;
					}
				}
			}

			if (takedownno == 4)
			{
				// Plane
				System.Random rnd = new System.Random();
				// The plane uses the same spawn ranges as the helicopter but spawns at height
				// 441.66.
				var x = rnd.Next(-3314, -2947);
				var y = rnd.Next(-3663, 6715);
				Model mdl = new Model("Dodo");
				mdl.Request(10);
				Vehicle Dodo = World.CreateVehicle(mdl, new Vector3(x, y, 441.6604f), 104.2951f);
				while (!Dodo.Exists()) { Wait(100); }
				Dodo.AddBlip();
				Dodo.CurrentBlip.Color = BlipColor.Red;
				Dodo.CurrentBlip.Name = "Rival Delivery";
				Dodo.CurrentBlip.ShowRoute = true;
				Dodo.CurrentBlip.Sprite = BlipSprite.PlaneDrop;
				Dodo.CurrentBlip.Color = BlipColor.Red;
				Ped dodo = Dodo.CreatePedOnSeat(VehicleSeat.Driver, "csb_ramp_mex");
				while (!dodo.Exists()) { Wait(100); }
				GTA.Native.Function.Call((GTA.Native.Hash)0xB195FFA8042FC5C3, new GTA.Native.InputArgument[]
					{
				dodo,100f
					});
				// Unlike the wander tasks in the other branches, the plane gets a mission task
				// whose target ped is the player character, along with the fixed numeric
				// parameters shown.
				GTA.Native.Function.Call(GTA.Native.Hash.TASK_PLANE_MISSION, new GTA.Native.InputArgument[]
		{
			dodo,
			Dodo,
			0,
			Game.Player.Character,
			0,
			0,
			0,
			6,
			0f,
			0f,
			0f,
			2500f,
			-1500f
		});
				Wait(2000);
				GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, new GTA.Native.InputArgument[]
	{
			-1,
			"CHALLENGE_UNLOCKED",
			"HUD_AWARDS",
			1
	});
				GTA.UI.Notify("~b~Job: ~w~A plane has been spotted delivering cargo to smugglers. Take them out.");
				black = true;

				while (black == true)
				{
					TickWhile();
					Script.Wait(5);
					if (Function.Call<Boolean>(GTA.Native.Hash.IS_VEHICLE_DRIVEABLE, Dodo))
					{
						UI.ShowSubtitle("Destroy the ~r~plane ~w~delivering goods.", 5000);

						if (Game.Player.IsDead)
						{
							Function.Call(GTA.Native.Hash.PREPARE_MUSIC_EVENT, new GTA.Native.InputArgument[]
							{
								"OJDA_STOP"
							});
							Script.Wait(500);
							Function.Call(GTA.Native.Hash.TRIGGER_MUSIC_EVENT, new GTA.Native.InputArgument[]
						   {
								"OJDA_STOP"
						   });
							Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
							{
									 "OJDA5_START"
							});
							Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
							{
									"OJDA_STOP"
							});
							Globals.progress = 0;
							Vector3 location = Function.Call<Vector3>(GTA.Native.Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new GTA.Native.InputArgument[]
							{
									Dodo,
									0,
									0,
									0
							});
							Ped[] nearbyPeds = GTA.World.GetNearbyPeds(location, 20f);
							for (int i = 0; i < nearbyPeds.Length; i++)
							{
								nearbyPeds[i].Kill();
								nearbyPeds[i].Delete();
							}
							Vehicle[] nearbyVehicles = World.GetNearbyVehicles(location, 20f);
							foreach (Vehicle vehicle in nearbyVehicles)
							{
								vehicle.Delete();
							}
							// Only black is cleared in this branch's death path, so black2 keeps
							// whatever value it had, unlike in the boat and helicopter branches.
							black = false;

							break;
						}
					}
					// This is the same pass condition as in the other branches, checked against
					// Dodo.
					if ((Globals.progress == 1) && !Function.Call<Boolean>(GTA.Native.Hash.IS_VEHICLE_DRIVEABLE, Dodo))
					{
						Function.Call(GTA.Native.Hash.PREPARE_MUSIC_EVENT, new GTA.Native.InputArgument[]
						{
								"OJDA_STOP"
						});
						Script.Wait(500);
						Function.Call(GTA.Native.Hash.TRIGGER_MUSIC_EVENT, new GTA.Native.InputArgument[]
					   {
								"OJDA_STOP"
					   });
						Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
						{
								 "OJDA5_START"
						});
						Function.Call(GTA.Native.Hash.CANCEL_MUSIC_EVENT, new GTA.Native.InputArgument[]
						{
								"OJDA_STOP"
						});
						if (Dodo.CurrentBlip.Exists())
						{
							Dodo.CurrentBlip.Remove();
						}
						black = false;
						Wait(5000);
						GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, new GTA.Native.InputArgument[]
				{
						-1,
						"Mission_Pass_Notify",
						"DLC_HEISTS_GENERAL_FRONTEND_SOUNDS",
						1
				});
						BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
						// The rivalno increment and its cap are the same as in the helicopter
						// branch.
						if (Globals.rivalno < 4)
						{
							Globals.rivalno += 0.25;
						}


						Wait(4000);
						GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, new GTA.Native.InputArgument[]
				{
						-1,
						"CHALLENGE_UNLOCKED",
						"HUD_AWARDS",
						1
				});
						GTA.UI.Notify("~b~Job: ~w~Job complete. $5000 has been deposited in to your bank account.");
						Globals.progress = 0;
						Game.Player.Money += 5000;
						Wait(3000);
						Vector3 location2 = Function.Call<Vector3>(GTA.Native.Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new GTA.Native.InputArgument[]
							{
									Dodo,
									0,
									0,
									0
							});
						Ped[] nearbyPeds = GTA.World.GetNearbyPeds(location2, 20f);
						for (int i = 0; i < nearbyPeds.Length; i++)
						{
							if (nearbyPeds[i] != Game.Player.Character) nearbyPeds[i].Delete();
						}
						Vehicle[] nearbyVehicles = World.GetNearbyVehicles(location2, 20f);
						foreach (Vehicle vehicle in nearbyVehicles)
						{
							// As in the other branches, the player's current and last vehicles are
							// kept before the final break.
							if (vehicle != Game.Player.LastVehicle && !Game.Player.Character.IsInVehicle(vehicle)) vehicle.Delete();
						}
						break;
					}
				}
			}

		}

	}




}
