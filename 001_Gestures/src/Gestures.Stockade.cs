/*
 * Runs an armored-truck heist as one blocking loop inside Stock. A stage counter in the progress
 * field moves from an intro, to spawning and chasing the Stockade, blowing its rear doors,
 * grabbing the dropped case and losing the police, then to a drop-off cutscene and a payout. Each
 * pass of the loop calls TickWhile, waits 5 ms and runs whichever stage blocks match progress. The
 * blocks are separate ifs rather than else-ifs, so a stage that advances progress falls straight
 * into the next stage in the same pass. The truck, guards, blip and case are kept in instance
 * fields so that the death branch and the final stage can remove them, and clearing black ends the
 * loop.
 */
using GTA;
using GTA.Math;
using GTA.Native;
using NativeUI;
using System;
using System.Drawing;


namespace Gestures
{
	public partial class Gestures : Script
	{
		/// <summary>
		/// Does not return until black is cleared, either by the player dying or by finishing stage
		/// 500, so the caller's script thread is held for the whole heist.
		/// </summary>
		public void Stock()
		{
			// Resetting progress here means every call starts from the intro, whatever stage a
			// previous run stopped at.
			this.progress = 0;
			this.black = true;
			while (this.black)
			{
				this.TickWhile();
				Script.Wait(5);
				// The death check runs before any stage on every pass, so dying at any point
				// aborts the heist, restores normal police behaviour and deletes whatever truck,
				// guards and blip have been created so far.
				if (Game.Player.Character.IsDead)
				{
					this.RemoveBag();
					Game.Player.WantedLevel = 0;
					Game.MaxWantedLevel = 5;
					Game.Player.IgnoredByPolice = false;
					this.progress = 0;
					Globals.progress = 0;
					// Each entity is checked for null and Exists because death can happen before
					// stage 1 has spawned anything, or after the game has already removed them.
					if (this.tblip != null && this.tblip.Exists())
					{
						this.tblip.Remove();
					}
					if (this.g1 != null && this.g1.Exists())
					{
						this.g1.Delete();
					}
					if (this.g2 != null && this.g2.Exists())
					{
						this.g2.Delete();
					}
					if (this.pbus != null && this.pbus.Exists())
					{
						this.pbus.Delete();
					}
					// The stop cue is prepared, waited on for 500 ms and triggered, and then both
					// the start and stop cues are cancelled so neither stays pending. Stage 500
					// repeats the same sequence.
					Function.Call(Hash.PREPARE_MUSIC_EVENT, new InputArgument[]
					{
						"JH1_STOP"
					});
					Script.Wait(500);
					Function.Call(Hash.TRIGGER_MUSIC_EVENT, new InputArgument[]
					{
						"JH1_STOP"
					});
					Function.Call(Hash.CANCEL_MUSIC_EVENT, new InputArgument[]
					{
						"JH1_START"
					});
					Function.Call(Hash.CANCEL_MUSIC_EVENT, new InputArgument[]
					{
						"JH1_STOP"
					});
					// Clearing black ends the while loop after this pass, and black2 and black3
					// are cleared with it.
					this.black = false;
					this.black2 = false;
					this.black3 = false;
				}
				else
				{
					// Stage 0 runs once per call. It blocks for about 3 seconds in total, showing
					// the heist banner and starting the music, then sets progress to 1, which the
					// next block handles in the same pass.
					if (this.progress == 0)
					{
						Script.Wait(1000);
						Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[]
						{
							-1,
							"Out_Of_Bounds_Timer",
							"DLC_HEISTS_GENERAL_FRONTEND_SOUNDS",
							1
						});
						BigMessageThread.MessageInstance.ShowSimpleShard("Heist", "Steal the diamonds from the Stockade.", 5000);
						Script.Wait(1000);
						Function.Call(Hash.PREPARE_MUSIC_EVENT, new InputArgument[]
						{
							"JH1_START"
						});
						Script.Wait(1000);
						Function.Call(Hash.TRIGGER_MUSIC_EVENT, new InputArgument[]
						{
							"JH1_START"
						});
						this.progress = 1;
					}
					if (this.progress == 1)
					{
						// The subtitle keeps being shown on every pass until sticky bombs are in
						// the inventory, and only then does the truck get spawned.
						if (!Game.Player.Character.Weapons.HasWeapon(WeaponHash.StickyBomb))
						{
							UI.ShowSubtitle("Go to ~y~Ammu-Nation ~w~and get some ~g~Sticky Bombs.", 5000);
						}
						if (Game.Player.Character.Weapons.HasWeapon(WeaponHash.StickyBomb))
						{
							this.SendPictureNotification("I've marked the location of the Stockade on your map. Get close to it and blow those doors off.", "CHAR_LESTER", 0, 1, "Lester", "");
							Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[]
							{
								-1,
								"Event_Start_Text",
								"GTAO_FM_Events_Soundset"
							});
							// Random.Next(1, 9) returns 1 through 8. Spots 1 and 7 share a
							// location and spots 6 and 8 share another, so those two locations are
							// twice as likely as the others.
							int spot = new Random().Next(1, 9);
							if (spot == 1)
							{
								Globals.xpos = 910.94f;
								Globals.ypos = -41.78f;
								Globals.zpos = 78.76f;
								Globals.heading = 142.16f;
							}
							if (spot == 2)
							{
								Globals.xpos = 981.36f;
								Globals.ypos = -3059.4f;
								Globals.zpos = 5.9f;
								Globals.heading = 83.17f;
							}
							if (spot == 3)
							{
								Globals.xpos = -2958.26f;
								Globals.ypos = 492.56f;
								Globals.zpos = 15.3f;
								Globals.heading = 82.66f;
							}
							if (spot == 4)
							{
								Globals.xpos = -114.12f;
								Globals.ypos = 6450.95f;
								Globals.zpos = 31.39f;
								Globals.heading = 220.16f;
							}
							if (spot == 5)
							{
								Globals.xpos = 1634f;
								Globals.ypos = 3235.75f;
								Globals.zpos = 40.41f;
								Globals.heading = 277.98f;
							}
							if (spot == 6)
							{
								Globals.xpos = 1810.5f;
								Globals.ypos = 331.47f;
								Globals.zpos = 171.56f;
								Globals.heading = 351.67f;
							}
							if (spot == 7)
							{
								Globals.xpos = 910.94f;
								Globals.ypos = -41.78f;
								Globals.zpos = 78.76f;
								Globals.heading = 142.16f;
							}
							if (spot == 8)
							{
								Globals.xpos = 1810.5f;
								Globals.ypos = 331.47f;
								Globals.zpos = 171.56f;
								Globals.heading = 351.67f;
							}
							if (spot == 9)
							{
								Globals.xpos = 1634f;
								Globals.ypos = 3235.75f;
								Globals.zpos = 40.41f;
								Globals.heading = 277.98f;
							}
							// Next(1, 5) returns 1 through 4. A value of 1 leaves the driver alone
							// and unarmed by this code, which is the case stage 2 lets the player
							// make surrender by aiming. Values 2 to 4 add an armed passenger and
							// arm the driver.
							this.guard = new Random().Next(1, 5);
							Model model = new Model(VehicleHash.Stockade);
							model.Request(10);
							// The truck is first dropped at a point up to 1500 units around the
							// player. After a 2-second wait it is moved onto the nearest street so
							// that it spawns on a road, and the blip with its route then follows
							// it.
							this.pbus = World.CreateVehicle(model, Game.Player.Character.Position.Around(1500f), 0f);
							Script.Wait(2000);
							this.pbus.PlaceOnNextStreet();
							this.tblip = this.pbus.AddBlip();
							this.tblip.Sprite = BlipSprite.ArmoredTruck;
							this.tblip.Color = BlipColor.Green;
							this.tblip.ShowRoute = true;
							this.tblip.Scale = 0.8f;
							this.g1 = World.CreatePed(PedHash.Armoured01SMM, this.pbus.Position);
							this.g1.Heading = 312.3239f;
							this.g1.Health = 100;
							this.g1.SetIntoVehicle(this.pbus, VehicleSeat.Driver);
							Function.Call(Hash.SET_DRIVER_ABILITY, new InputArgument[]
							{
								this.g1,
								100f
							});
							// The driver is put on a wandering drive at speed 20, so the player
							// has to chase a moving target rather than reach a parked vehicle.
							Function.Call(Hash.TASK_VEHICLE_DRIVE_WANDER, new InputArgument[]
							{
								this.g1,
								this.pbus,
								20f,
								447
							});
							if (this.guard == 2 || this.guard == 3 || this.guard == 4 || this.guard == 5)
							{
								this.g2 = World.CreatePed(PedHash.Armoured01SMM, this.pbus.Position);
								this.g2.Heading = 312.3239f;
								this.g2.Health = 100;
								this.g2.SetIntoVehicle(this.pbus, VehicleSeat.Passenger);
								this.g1.Weapons.Give(WeaponHash.Pistol50, 1000, true, true);
								this.g2.Weapons.Give(WeaponHash.SpecialCarbine, 1000, true, true);
							}
							// Progress only reaches 2 inside the sticky-bomb branch, so stage 2
							// can rely on pbus and g1 having been created.
							this.progress = 2;
						}
					}
					if (this.progress == 2)
					{
						// The "catch up" prompt and all of the interaction logic below are gated
						// on the player being within 80 units of the driver.
						bool nearDriver = Game.Player.Character.Position.DistanceTo(this.g1.Position) < 80f;
						if (Game.Player.Character.Position.DistanceTo(this.g1.Position) > 80f)
						{
							UI.ShowSubtitle("Catch up with the ~y~Stockade.", 5000);
						}
						if (nearDriver)
						{
							// With a lone driver, aiming at him makes him leave the truck and
							// kneel. The two-second waits let him exit and finish the
							// stand-to-kneel animation before the looping kneel (duration -1)
							// begins, and the wanted level is raised to 1.
							if (this.guard == 1 && Function.Call<bool>(Hash.IS_PLAYER_FREE_AIMING_AT_ENTITY, new InputArgument[]
							{
								Game.Player,
								this.g1
							}))
							{
								this.g1.AlwaysKeepTask = true;
								this.g1.BlockPermanentEvents = true;
								this.g1.Task.LeaveVehicle(this.pbus, false);
								Script.Wait(2000);
								this.g1.Task.PlayAnimation("misstrevor1", "ortega_stand_to_kneel_ort", 1f, 2000, true, 1f);
								Script.Wait(2000);
								this.g1.Task.PlayAnimation("misstrevor1", "ortega_kneel_loop_ort", 1f, -1, true, 1f);
								this.g1.AlwaysKeepTask = true;
								Game.Player.IgnoredByPolice = false;
								Game.MaxWantedLevel = 5;
								Game.Player.WantedLevel = 1;
								Script.Wait(2000);
								this.black3 = true;
							}
							// Killing the driver raises the wanted level to 2, and opening the
							// truck raises it to 3 below, so the police response grows with each
							// step.
							if (this.g1.IsDead)
							{
								Game.Player.IgnoredByPolice = false;
								Game.MaxWantedLevel = 5;
								Game.Player.WantedLevel = 2;
							}
							// The prompt stays up while any of the three rear openings is still
							// closed.
							if (!this.pbus.IsDoorOpen(VehicleDoor.BackRightDoor) || !this.pbus.IsDoorOpen(VehicleDoor.BackLeftDoor) || !this.pbus.IsDoorOpen(VehicleDoor.Trunk))
							{
								UI.ShowSubtitle("Blow the ~y~back doors ~w~open.", 5000);
							}
							// The stage completes when the truck can no longer be driven or any
							// one rear door or the trunk is open. One opened door is enough, even
							// though the prompt above asks for all of them.
							if (!this.pbus.IsDriveable || this.pbus.IsDoorOpen(VehicleDoor.BackRightDoor) || this.pbus.IsDoorOpen(VehicleDoor.BackLeftDoor) || this.pbus.IsDoorOpen(VehicleDoor.Trunk))
							{
								Game.Player.IgnoredByPolice = false;
								Game.MaxWantedLevel = 5;
								Game.Player.WantedLevel = 3;
								new Model("prop_security_case_01").Request();
								// Blocks until the case model is loaded, because creating the
								// pickup with an unloaded model would have nothing to show.
								while (!new Model("prop_security_case_01").IsLoaded)
								{
									Script.Wait(50);
								}
								// Places the case behind the truck: it goes along the reversed
								// forward vector by half the model's length plus 0.5. For a model
								// 7 units long that is 3.5 + 0.5 = 4 units behind the truck's
								// centre.
								Vector3 position = Vector3.Add(this.pbus.Position, Vector3.Multiply(this.pbus.ForwardVector * -1f, this.pbus.Model.GetDimensions().Y / 2f + 0.5f));
								this.cashcase = World.CreatePickup(PickupType.CustomScript, position, new Model("prop_security_case_01"), 1000);
								Script.Wait(5);
								this.progress = 3;
							}
						}
					}
					if (this.progress == 3)
					{
						if (this.cashcase != null)
						{
							if (this.cashcase.ObjectExists())
							{
								UI.ShowSubtitle("Steal the ~g~diamonds.", 5000);
							}
							// The case object disappearing is taken as the player having picked it
							// up, and the bag is then given.
							if (!this.cashcase.ObjectExists())
							{
								this.GiveBag();
								// Progress moves to 4 only inside this check, after the truck's
								// blip is removed.
								if (this.tblip.Exists())
								{
									this.tblip.Remove();
									this.progress = 4;
								}
							}
						}
					}
					if (this.progress == 4)
					{
						if (Game.Player.WantedLevel >= 1)
						{
							UI.ShowSubtitle("Lose the Cops.", 5000);
						}
						// Once the wanted level reaches zero, the blip field is reused for a fixed
						// drop-off marker, and the route to it is turned on.
						if (Game.Player.WantedLevel < 1)
						{
							this.progress = 5;
							this.tblip = World.CreateBlip(new Vector3(-476f, -2714f, 6f));
							this.tblip.Name = "Drop off";
							this.tblip.ShowRoute = true;
							this.tblip.Color = (BlipColor)66;
						}
					}
					if (this.progress == 5)
					{
						// These settings are reapplied on every pass of stage 5, so the police
						// cannot come back while the player drives to the drop-off.
						Game.Player.WantedLevel = 0;
						Game.MaxWantedLevel = 0;
						Game.Player.IgnoredByPolice = true;
						if (Game.Player.Character.Position.DistanceTo(new Vector3(-476f, -2714f, 6f)) > 10f)
						{
							UI.ShowSubtitle("Go to the ~y~drop off.", 5000);
						}
						// Arriving within 10 units fades to black and deletes every vehicle within
						// 50 units. The cutscene plays at this same fixed point.
						if (Game.Player.Character.Position.DistanceTo(new Vector3(-476f, -2714f, 6f)) < 10f)
						{
							Game.FadeScreenOut(1000);
							Script.Wait(1000);
							Vehicle[] nearbyVehicles = World.GetNearbyVehicles(Game.Player.Character.Position, 50f);
							for (int i = 0; i < nearbyVehicles.Length; i++)
							{
								nearbyVehicles[i].Delete();
							}
							this.RemoveBag();
							Model playerModel = Game.Player.Character.Model;
							playerModel.Request(10000);
							Model extraModel = new Model(-1404353274);
							extraModel.Request(10000);
							// Both models are polled until loaded, because each Request call above
							// only waits up to its timeout.
							while (!playerModel.IsLoaded)
							{
								Script.Wait(50);
							}
							while (!extraModel.IsLoaded)
							{
								Script.Wait(50);
							}
							// saveOutfit is called on the player before the cutscene, and setOutit
							// is applied after it has started.
							this.saveOutfit(Game.Player.Character);
							// Three extra peds are spawned at the player and made fully
							// transparent with alpha 0. They are registered below with the
							// player's model so that the other cutscene roles have entities to
							// use, and they are deleted once the cutscene ends.
							this.cutscene1 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
							this.cutscene2 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
							this.cutscene3 = World.CreatePed(new Model(-1404353274), Game.Player.Character.Position);
							Function.Call(Hash.SET_ENTITY_ALPHA, new InputArgument[]
							{
								this.cutscene1,
								0,
								false
							});
							Function.Call(Hash.SET_ENTITY_ALPHA, new InputArgument[]
							{
								this.cutscene2,
								0,
								false
							});
							Function.Call(Hash.SET_ENTITY_ALPHA, new InputArgument[]
							{
								this.cutscene3,
								0,
								false
							});
							Function.Call(Hash.REQUEST_CUTSCENE, new InputArgument[]
							{
								"hs3f_all_drp3"
							});
							// The 1500 ms pause gives the requested cutscene time to load before
							// entities are registered for it.
							Script.Wait(1500);
							Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, new InputArgument[]
							{
								this.cutscene1,
								"MP_2",
								0,
								Game.Player.Character.Model,
								64
							});
							Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, new InputArgument[]
							{
								this.cutscene2,
								"MP_3",
								0,
								Game.Player.Character.Model,
								64
							});
							Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, new InputArgument[]
							{
								this.cutscene3,
								"MP_4",
								0,
								Game.Player.Character.Model,
								64
							});
							// The player character takes the MP_1 role, and the invisible peds
							// take MP_2 to MP_4.
							Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, new InputArgument[]
							{
								Game.Player.Character,
								"MP_1",
								0,
								Game.Player.Character.Model,
								64
							});
							Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, new InputArgument[]
							{
								this.cutscene1,
								"MP_2",
								0,
								Game.Player.Character.Model,
								64
							});
							Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, new InputArgument[]
							{
								this.cutscene2,
								"MP_3",
								0,
								Game.Player.Character.Model,
								64
							});
							Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, new InputArgument[]
							{
								this.cutscene3,
								"MP_4",
								0,
								Game.Player.Character.Model,
								64
							});
							Script.Wait(250);
							Function.Call(Hash.START_CUTSCENE_AT_COORDS, new InputArgument[]
							{
								-476f,
								-2714f,
								6f,
								8
							});
							Script.Wait(100);
							this.setOutit(Game.Player.Character);
							this.setOutit(Game.Player.Character);
							Game.FadeScreenIn(1000);
							// Blocks until the cutscene finishes, then fades out straight away.
							// Stage 500 fades back in after one second.
							while (Function.Call<bool>(Hash.IS_CUTSCENE_PLAYING, new InputArgument[]
							{
								8
							}))
							{
								Script.Wait(50);
							}
							Game.FadeScreenOut(1);
							this.cutscene1.Delete();
							this.cutscene2.Delete();
							this.cutscene3.Delete();
							// 500 is the final stage value, and the next block handles it within
							// this same pass.
							this.progress = 500;
						}
					}
					if (this.progress == 500)
					{
						Script.Wait(1000);
						Game.FadeScreenIn(1000);
						// Restores the normal police settings that stage 5 had switched off.
						Game.Player.WantedLevel = 0;
						Game.MaxWantedLevel = 5;
						Game.Player.IgnoredByPolice = false;
						this.progress = 0;
						this.black = false;
						Function.Call(Hash.PREPARE_MUSIC_EVENT, new InputArgument[]
						{
							"JH1_STOP"
						});
						Script.Wait(500);
						Function.Call(Hash.TRIGGER_MUSIC_EVENT, new InputArgument[]
						{
							"JH1_STOP"
						});
						Function.Call(Hash.CANCEL_MUSIC_EVENT, new InputArgument[]
						{
							"JH1_START"
						});
						Function.Call(Hash.CANCEL_MUSIC_EVENT, new InputArgument[]
						{
							"JH1_STOP"
						});
						// Next(5000, 20000) gives a payout from 5000 to 19999, inclusive. The same
						// value is shown in the notification and added to the player's money.
						int reward = new Random().Next(5000, 20000);
						Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[]
						{
							-1,
							"Mission_Pass_Notify",
							"DLC_HEISTS_GENERAL_FRONTEND_SOUNDS",
							1
						});
						BigMessageThread.MessageInstance.ShowColoredShard("HEIST PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
						Script.Wait(3000);
						Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[]
						{
							-1,
							"CHALLENGE_UNLOCKED",
							"HUD_AWARDS",
							1
						});
						UI.Notify("~g~$" + reward + " ~w~has been deposited in to your account.", false);
						Game.Player.Money += reward;
						Globals.progress = 0;
						if (this.tblip != null && this.tblip.Exists())
						{
							this.tblip.Remove();
						}
						this.black = false;
						this.black2 = false;
						this.black3 = false;
						// An offset of zero from the truck is just its world position. The cleanup
						// below deletes every ped and vehicle within 50 units of where the truck
						// was left.
						Vector3 vanPosition = Function.Call<Vector3>(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, new InputArgument[]
						{
							this.pbus,
							0,
							0,
							0
						});
						Ped[] nearbyPeds = World.GetNearbyPeds(vanPosition, 50f);
						for (int j = 0; j < nearbyPeds.Length; j++)
						{
							nearbyPeds[j].Delete();
						}
						Vehicle[] nearbyVehicles = World.GetNearbyVehicles(vanPosition, 50f);
						for (int k = 0; k < nearbyVehicles.Length; k++)
						{
							nearbyVehicles[k].Delete();
						}
					}
				}
			}
		}
	}
}
