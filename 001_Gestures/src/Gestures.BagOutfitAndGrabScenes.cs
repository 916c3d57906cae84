/*
 * Changes the player's clothing and runs heist animation scenes through game natives. RemoveBag
 * sets one component slot for five known player models, saveOutfit copies twelve component slots
 * into the D and T fields, and setOutit writes those same fields back, so a save has to happen
 * before a restore. The two grab methods build a synchronized scene at a PosInfo and play both the
 * ped and the shared _bagProp in it. They then yield frame by frame until the scene ends, showing
 * a loot prop and raising _take and the TAKE bar as anim events fire. The door scene starts a
 * similar scene but returns its id at once.
 */
using GTA;
using GTA.Native;
using NativeUI;

namespace Gestures
{
	public partial class Gestures : Script
	{
		/// <summary>
		/// Sets a single component slot to drawable 0, texture 0, with 2 as the last argument. The
		/// slot depends on the model: 9 for the three story characters and 5 for the two freemode
		/// models. Any other model is left unchanged because none of the checks match.
		/// </summary>
		private void RemoveBag()
		{
			if (Game.Player.Character.Model == PedHash.Franklin)
			{
				Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
				{
					Game.Player.Character,
					9,
					0,
					0,
					2
				});
			}
			if (Game.Player.Character.Model == PedHash.Michael)
			{
				Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
				{
					Game.Player.Character,
					9,
					0,
					0,
					2
				});
			}
			if (Game.Player.Character.Model == PedHash.Trevor)
			{
				Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
				{
					Game.Player.Character,
					9,
					0,
					0,
					2
				});
			}
			if (Game.Player.Character.Model == PedHash.FreemodeMale01)
			{
				Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
				{
					Game.Player.Character,
					5,
					0,
					0,
					2
				});
			}
			if (Game.Player.Character.Model == PedHash.FreemodeFemale01)
			{
				Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
				{
					Game.Player.Character,
					5,
					0,
					0,
					2
				});
			}
		}

		/// <summary>
		/// Records drawable values for component slots 0 through 11 into D0–D11. A second native,
		/// called by raw hash, fills T0–T11 for the same slots. setOutit reads these fields later,
		/// so they only describe an outfit after this method has run for some ped.
		/// </summary>
		private void saveOutfit(Ped ped)
		{
			this.D0 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				0
			});
			this.D1 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				1
			});
			this.D2 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				2
			});
			this.D3 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				3
			});
			this.D4 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				4
			});
			this.D5 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				5
			});
			this.D6 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				6
			});
			this.D7 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				7
			});
			this.D8 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				8
			});
			this.D9 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				9
			});
			this.D10 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				10
			});
			this.D11 = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[]
			{
				ped,
				11
			});
			// The T values read here are passed back later as the texture argument of
			// SET_PED_COMPONENT_VARIATION in setOutit.
			this.T0 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				0
			});
			this.T1 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				1
			});
			this.T2 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				2
			});
			this.T3 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				3
			});
			this.T4 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				4
			});
			this.T5 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				5
			});
			this.T6 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				6
			});
			this.T7 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				7
			});
			this.T8 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				8
			});
			this.T9 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				9
			});
			this.T10 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				10
			});
			this.T11 = Function.Call<int>((Hash)334205219021784294L, new InputArgument[]
			{
				ped,
				11
			});
		}

		/// <summary>
		/// Writes back the twelve slots in order, each as a D/T pair, with 1 as the last argument
		/// (RemoveBag passes 2 there). Nothing is read from the ped, so the result depends only on
		/// the fields stored by the most recent saveOutfit.
		/// </summary>
		private void setOutit(Ped ped)
		{
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				0,
				this.D0,
				this.T0,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				1,
				this.D1,
				this.T1,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				2,
				this.D2,
				this.T2,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				3,
				this.D3,
				this.T3,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				4,
				this.D4,
				this.T4,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				5,
				this.D5,
				this.T5,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				6,
				this.D6,
				this.T6,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				7,
				this.D7,
				this.T7,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				8,
				this.D8,
				this.T8,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				9,
				this.D9,
				this.T9,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				10,
				this.D10,
				this.T10,
				1
			});
			Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[]
			{
				ped,
				11,
				this.D11,
				this.T11,
				1
			});
		}

		/// <summary>
		/// Plays a cash grab clip named by type and blocks the calling script until the scene phase
		/// reaches 1. If a cart prop is given, a money pile appears in the player's hand and the
		/// take rises each time the animation releases it.
		/// </summary>
		private void CreateCashCartBlockingGrabbingScene(Ped ped, PosInfo pos, string type, Prop cart = null)
		{
			// The scene is placed at pos.Position with rotation (0, 0, pos.Heading), so the whole
			// clip is aligned to that spot and facing.
			int scene = Function.Call<int>(Hash.CREATE_SYNCHRONIZED_SCENE, new InputArgument[]
			{
				pos.Position.X,
				pos.Position.Y,
				pos.Position.Z,
				0f,
				0f,
				pos.Heading,
				2
			});
			Function.Call(Hash.TASK_SYNCHRONIZED_SCENE, new InputArgument[]
			{
				ped,
				scene,
				LoadDict("anim@heists@ornate_bank@grab_cash"),
				type,
				8f,
				-8f,
				3341,
				16,
				1148846080,
				0
			});
			// The bag prop plays the clip "bag_" + type from the same dictionary and scene. For
			// example, type "grab" gives "bag_grab", so the bag stays in step with the ped.
			Function.Call(Hash.PLAY_SYNCHRONIZED_ENTITY_ANIM, new InputArgument[]
			{
				this._bagProp,
				scene,
				"bag_" + type,
				LoadDict("anim@heists@ornate_bank@grab_cash"),
				8f,
				-8f,
				0,
				1148846080
			});
			if (cart != null)
			{
				// The pile model is requested with a 10000 wait value, spawned at the player's
				// position, frozen, made non-colliding and invincible, and hidden. It stays hidden
				// until the CASH_APPEAR event.
				Model model = new Model("hei_prop_heist_cash_pile");
				model.Request(10000);
				this._thermiteProp = World.CreateProp(model, Game.Player.Character.Position, false, false);
				this._thermiteProp.FreezePosition = true;
				this._thermiteProp.HasCollision = false;
				this._thermiteProp.IsInvincible = true;
				this._thermiteProp.IsVisible = false;
				model.MarkAsNoLongerNeeded();
				// A native called by raw hash is given the pile, the player character and the
				// index of the player's PH_L_Hand bone, followed by zero offsets and rotations.
				Function.Call((Hash)7753999234533660383L, new InputArgument[]
				{
					this._thermiteProp,
					Game.Player.Character,
					Game.Player.Character.GetBoneIndex(Bone.PH_L_Hand),
					0f,
					0f,
					0f,
					0f,
					0f,
					0f,
					0,
					0,
					0,
					0,
					2,
					1
				});
				Function.Call(Hash.PLAY_SYNCHRONIZED_ENTITY_ANIM, new InputArgument[]
				{
					cart,
					scene,
					"cart_cash_dissapear",
					LoadDict("anim@heists@ornate_bank@grab_cash"),
					8f,
					-8f,
					0,
					1148846080
				});
			}
			// Forces an immediate animation update on the bag so it takes its scene pose before
			// the first yield.
			Function.Call(Hash.FORCE_ENTITY_AI_AND_ANIMATION_UPDATE, new InputArgument[]
			{
				this._bagProp
			});
			int frames = 0;
			bool stalled = false;
			while (Function.Call<float>(Hash.GET_SYNCHRONIZED_SCENE_PHASE, new InputArgument[]
			{
				scene
			}) < 1f)
			{
				// Yielding once per pass lets the game advance the scene, so each loop iteration
				// is one frame.
				Script.Yield();
				if (cart != null)
				{
					// Anim events are polled on the player character, not on ped. CASH_APPEAR only
					// makes the pile visible again if it is hidden.
					if (Function.Call<bool>(Hash.HAS_ANIM_EVENT_FIRED, new InputArgument[]
					{
						Game.Player.Character,
						Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[]
						{
							"CASH_APPEAR"
						})
					}))
					{
						if (!this._thermiteProp.IsVisible)
						{
							this._thermiteProp.IsVisible = true;
						}
					}
					if (Function.Call<bool>(Hash.HAS_ANIM_EVENT_FIRED, new InputArgument[]
					{
						Game.Player.Character,
						Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[]
						{
							"RELEASE_CASH_DESTROY"
						})
					}))
					{
						// Only a visible pile is counted, and it is hidden right away. So the
						// release event pays once per appear/release cycle even if it reports over
						// several frames. For example, three cycles give 3 × 12777 = 38331 added
						// to _take.
						if (this._thermiteProp.IsVisible)
						{
							this._thermiteProp.IsVisible = false;
							this._take += 12777;
							// The timer bar is replaced instead of edited: the old bar is removed
							// from myPool and a new one with the updated total is added.
							this.myPool.Remove(this.myTextBar);
							this.myTextBar = new TextTimerBar("TAKE:", "~g~$" + this._take.ToString());
							this.myPool.Add(this.myTextBar);
							Function.Call((Hash)3423943577717663365L, new InputArgument[]
							{
								"HUD_FRONTEND_CUSTOM_SOUNDSET",
								1
							});
							Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[]
							{
								-1,
								"ROBBERY_MONEY_TOTAL",
								"HUD_FRONTEND_CUSTOM_SOUNDSET",
								1
							});
						}
					}
				}
				frames++;
				// If the scene phase is still exactly zero after more than 20 frames, the scene is
				// treated as never started. When a cart was passed, the scene is then rebuilt once
				// with a null cart, so the retry plays no cart animation, spawns no pile and adds
				// nothing to the take.
				if (frames > 20 && Function.Call<float>(Hash.GET_SYNCHRONIZED_SCENE_PHASE, new InputArgument[]
				{
					scene
				}) == 0f)
				{
					if (this._thermiteProp != null)
					{
						this._thermiteProp.Delete();
					}
					stalled = true;
					break;
				}
			}
			// Because the retry passes null for the cart, its own stall check cannot trigger
			// another retry, so there is at most one rebuild.
			if (stalled && cart != null)
			{
				this.CreateCashCartBlockingGrabbingScene(ped, pos, type, null);
			}
			if (this._thermiteProp != null)
			{
				this._thermiteProp.Delete();
			}
			// Ownership of the finished scene is taken only after the loop ends, whether it ended
			// normally or by a stall.
			Function.Call(Hash.TAKE_OWNERSHIP_OF_SYNCHRONIZED_SCENE, new InputArgument[]
			{
				scene
			});
		}

		/// <summary>
		/// Works the same way as the cash grab method, but with the gold table dictionary and a
		/// gold stack prop. The bag clip is named type + "_bag" instead of using a prefix.
		/// </summary>
		private void CreateGoldBlockingGrabbingScene(Ped ped, PosInfo pos, string type, Prop cart = null)
		{
			int scene = Function.Call<int>(Hash.CREATE_SYNCHRONIZED_SCENE, new InputArgument[]
			{
				pos.Position.X,
				pos.Position.Y,
				pos.Position.Z,
				0f,
				0f,
				pos.Heading,
				2
			});
			Function.Call(Hash.TASK_SYNCHRONIZED_SCENE, new InputArgument[]
			{
				ped,
				scene,
				LoadDict("anim@scripted@heist@ig1_table_grab@gold@male@"),
				type,
				8f,
				-8f,
				3341,
				16,
				1148846080,
				0
			});
			Function.Call(Hash.PLAY_SYNCHRONIZED_ENTITY_ANIM, new InputArgument[]
			{
				this._bagProp,
				scene,
				type + "_bag",
				LoadDict("anim@scripted@heist@ig1_table_grab@gold@male@"),
				8f,
				-8f,
				0,
				1148846080
			});
			if (cart != null)
			{
				Model model = new Model("h4_prop_h4_gold_stack_01a");
				model.Request(10000);
				this._thermiteProp = World.CreateProp(model, Game.Player.Character.Position, false, false);
				this._thermiteProp.FreezePosition = true;
				this._thermiteProp.HasCollision = false;
				this._thermiteProp.IsInvincible = true;
				this._thermiteProp.IsVisible = false;
				model.MarkAsNoLongerNeeded();
				Function.Call((Hash)7753999234533660383L, new InputArgument[]
				{
					this._thermiteProp,
					Game.Player.Character,
					Game.Player.Character.GetBoneIndex(Bone.PH_L_Hand),
					0f,
					0f,
					0f,
					0f,
					0f,
					0f,
					0,
					0,
					0,
					0,
					2,
					1
				});
				// The cart plays "grab_gold" in the same scene, so the table animation stays in
				// step with the ped and the bag.
				Function.Call(Hash.PLAY_SYNCHRONIZED_ENTITY_ANIM, new InputArgument[]
				{
					cart,
					scene,
					"grab_gold",
					LoadDict("anim@scripted@heist@ig1_table_grab@gold@male@"),
					8f,
					-8f,
					0,
					1148846080
				});
			}
			Function.Call(Hash.FORCE_ENTITY_AI_AND_ANIMATION_UPDATE, new InputArgument[]
			{
				this._bagProp
			});
			int frames = 0;
			bool stalled = false;
			while (Function.Call<float>(Hash.GET_SYNCHRONIZED_SCENE_PHASE, new InputArgument[]
			{
				scene
			}) < 1f)
			{
				Script.Yield();
				if (cart != null)
				{
					if (Function.Call<bool>(Hash.HAS_ANIM_EVENT_FIRED, new InputArgument[]
					{
						Game.Player.Character,
						Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[]
						{
							"CASH_APPEAR"
						})
					}))
					{
						if (!this._thermiteProp.IsVisible)
						{
							this._thermiteProp.IsVisible = true;
						}
					}
					if (Function.Call<bool>(Hash.HAS_ANIM_EVENT_FIRED, new InputArgument[]
					{
						Game.Player.Character,
						Function.Call<int>(Hash.GET_HASH_KEY, new InputArgument[]
						{
							"RELEASE_CASH_DESTROY"
						})
					}))
					{
						// Each appear/release cycle adds 50200 to _take. For example, two cycles
						// raise a take of 0 to 100400.
						if (this._thermiteProp.IsVisible)
						{
							this._thermiteProp.IsVisible = false;
							this._take += 50200;
							this.myPool.Remove(this.myTextBar);
							this.myTextBar = new TextTimerBar("TAKE:", "~g~$" + this._take.ToString());
							this.myPool.Add(this.myTextBar);
							Function.Call((Hash)3423943577717663365L, new InputArgument[]
							{
								"HUD_FRONTEND_CUSTOM_SOUNDSET",
								1
							});
							Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[]
							{
								-1,
								"ROBBERY_MONEY_TOTAL",
								"HUD_FRONTEND_CUSTOM_SOUNDSET",
								1
							});
						}
					}
				}
				frames++;
				// The frame counter is checked together with the phase. A scene that starts late
				// but moves past phase 0 within about 21 frames keeps running.
				if (frames > 20 && Function.Call<float>(Hash.GET_SYNCHRONIZED_SCENE_PHASE, new InputArgument[]
				{
					scene
				}) == 0f)
				{
					if (this._thermiteProp != null)
					{
						this._thermiteProp.Delete();
					}
					stalled = true;
					break;
				}
			}
			if (stalled && cart != null)
			{
				this.CreateGoldBlockingGrabbingScene(ped, pos, type, null);
			}
			if (this._thermiteProp != null)
			{
				this._thermiteProp.Delete();
			}
			Function.Call(Hash.TAKE_OWNERSHIP_OF_SYNCHRONIZED_SCENE, new InputArgument[]
			{
				scene
			});
		}

		/// <summary>
		/// Starts the thermal charge clip for ped and the bag, then returns the scene id right
		/// away. The caller has to track the scene's phase and handle its cleanup, because this
		/// method neither waits for the scene nor takes ownership of it.
		/// </summary>
		private int CreateDoorMeltingScene(Ped ped, PosInfo pos)
		{
			int scene = Function.Call<int>(Hash.CREATE_SYNCHRONIZED_SCENE, new InputArgument[]
			{
				pos.Position.X,
				pos.Position.Y,
				pos.Position.Z,
				0f,
				0f,
				pos.Heading,
				2
			});
			Function.Call(Hash.TASK_SYNCHRONIZED_SCENE, new InputArgument[]
			{
				ped,
				scene,
				LoadDict("anim@heists@ornate_bank@thermal_charge"),
				"thermal_charge",
				8f,
				-8f,
				3341,
				16,
				1148846080,
				0
			});
			Function.Call(Hash.PLAY_SYNCHRONIZED_ENTITY_ANIM, new InputArgument[]
			{
				this._bagProp,
				scene,
				"bag_thermal_charge",
				LoadDict("anim@heists@ornate_bank@thermal_charge"),
				8f,
				-8f,
				0,
				1148846080
			});
			Function.Call(Hash.FORCE_ENTITY_AI_AND_ANIMATION_UPDATE, new InputArgument[]
			{
				this._bagProp
			});
			return scene;
		}
	}
}
