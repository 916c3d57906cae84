/*
 * Handles selections from the mod's NativeUI menus: a single handler compares the chosen item with
 * each known menu item and runs the matching action. The actions are menu navigation, paid
 * services, outfit toggles and job launchers. Navigation calls RefreshIndex on a menu before
 * hiding it and showing another. Paid services check money and the player's or vehicle's state
 * before charging. Outfit toggles read a ped component or prop once and then flip it. Job
 * launchers set shared progress values and call a job method. The tests form a flat chain of ifs,
 * so every test runs on each call, and the facial mood from the express list is reapplied on every
 * selection. Script.Wait pauses let the mask animation play before the outfit changes.
 */
using System;
using System.Linq;
using System.Threading.Tasks;

using GTA;
using GTA.Native;
using NativeUI;

namespace Gestures
{
    public partial class Gestures : Script
    {

        /// <summary>
        /// Only item is read; it is compared by reference with the menu item fields, and sender and
        /// index are ignored. One call can run at most one item branch, but it can run several of a
        /// branch's inner checks.
        /// </summary>
        private void onMainMenuItemSelect(UIMenu sender, UIMenuItem item, int index)
        {

            // Paid repair for the vehicle the player is sitting in, priced at 15000.
            if (item == repairvehicle)
            {
                // Vehicle health above 930 counts as undamaged. The null test comes first, so
                // Health is never read when the player is on foot.
                if (Game.Player.Character.CurrentVehicle != null && Game.Player.Character.CurrentVehicle.Health > 930)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "On_Call_Player_Join", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1 }); //dlc beep 
                    UI.Notify("Your vehicle doesn't need repairing.");
                }

                // These checks are separate ifs, not else-ifs, so one selection can show both this
                // notice and the one above. Neither notice stops the purchase test below from
                // running.
                if (Game.Player.Money < 15000)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "On_Call_Player_Join", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1 }); //dlc beep 
                    UI.Notify("You don't have enough money to bribe the authorities.");
                    Game.Player.Character.Alpha = 200;

                }

                // The repair runs only when money is at least 15000, the player is in a vehicle
                // and its health is below 930. Example: with money 20000 and vehicle health 700,
                // money drops to 5000 and health becomes 1000.
                if (Game.Player.Money >= 15000 && Game.Player.Character.CurrentVehicle != null && Game.Player.Character.CurrentVehicle.Health < 930)
                {

                    mainMenu.RefreshIndex();
                    carmenu.Visible = !carmenu.Visible;
                    Game.Player.Money = Game.Player.Money - 15000;
                    Game.Player.Character.CurrentVehicle.Repair();
                    Game.Player.Character.CurrentVehicle.Wash();
                    // Health is set after Repair and Wash, so the final value is always 1000
                    // whatever Repair leaves it at.
                    Game.Player.Character.CurrentVehicle.Health = 1000;
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "CONFIRM_BEEP", "HUD_MINI_GAME_SOUNDSET", 1 });
                    UI.Notify("Your vehicle has been repaired for $15,000.");
                }
            }

            // Opens the player menu from the main menu. Each navigation branch calls RefreshIndex
            // on a menu before changing its visibility.
            if (item == playermenubutton)
            {
                mainMenu.RefreshIndex();
                mainMenu.Visible = !mainMenu.Visible;
                playermenu.RefreshIndex();
                playermenu.Visible = true;
            }

            // Toggles a prop in ped prop slot 1.
            if (item == rebreather)
            {
                playermenu.RefreshIndex();
                playermenu.Visible = !mainMenu.Visible;
               
                // The unarmed weapon and the mask animation are used only on foot. In a vehicle
                // the prop changes at once, with no wait.
                if (Game.Player.Character.IsInVehicle() == false)
                {
                    Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 0, true, false);                                          //gives the ped unarmed
                    Game.Player.Character.Task.PlayAnimation("mp_masks@on_foot", "put_on_mask", 100, 700, true, 1);  //plays animation
                    // Wait yields this script for 800 ms, which covers the 700 duration passed to
                    // PlayAnimation, so the prop changes after the clip has run.
                    Wait(800);
                }
                // propindex is a class field that the addbag branch also reuses. Here it holds the
                // prop in slot 1, and -1 means the slot is empty.
                propindex = Function.Call<int>(Hash.GET_PED_PROP_INDEX, new InputArgument[] { Game.Player.Character, 1 });      // defines 'propindex' as what the player is currently wearing

                // Only the three listed models receive a prop. Any other model with an empty slot
                // is left as it is.
                if (propindex == -1)
                {
                    if (Game.Player.Character.Model == PedHash.FreemodeFemale01)       //mp female
                    {
                        // The female model gets drawable 1 in slot 1, while Franklin and Michael
                        // both get drawable 0.
                        Function.Call(Hash.SET_PED_PROP_INDEX, new InputArgument[] { Game.Player.Character, 1, 1, 0, 0 });
                    }

                    if (Game.Player.Character.Model == PedHash.Franklin)       //franklin
                    {
                        Function.Call(Hash.SET_PED_PROP_INDEX, new InputArgument[] { Game.Player.Character, 1, 0, 0, 0 });

                    }

                    if (Game.Player.Character.Model == PedHash.Michael)        //michael
                    {
                        Function.Call(Hash.SET_PED_PROP_INDEX, new InputArgument[] { Game.Player.Character, 1, 0, 0, 0 });

                    }

                }

                // This tests the value read before the block above, so a prop that was just put on
                // is not cleared again in the same call. CLEAR_ALL_PED_PROPS removes every prop,
                // not only the one in slot 1.
                if (propindex > -1)
                {
                    Function.Call(Hash.CLEAR_ALL_PED_PROPS, new InputArgument[] { Game.Player.Character });
                }

            }

            // Moves from the job menu to the heist submenu.
            if (item == Diamond)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = false;
                heistsubmenu.RefreshIndex();
                heistsubmenu.Visible = true;
            }


            // Starts the heist using the approach choices from the heist submenu's lists.
            if (item == begin)
            {
                heistsubmenu.RefreshIndex();
                heistsubmenu.Visible = false;
                // Each casinoaccess index from 0 to 3 maps to one heisttype string. An index
                // outside that range leaves heisttype at its earlier value.
                if (casinoaccess.Index == 0)
                {
                    heisttype = "emp";
                }

                if (casinoaccess.Index == 1)
                {
                    heisttype = "gruppe";
                }

                if (casinoaccess.Index == 2)
                {
                    heisttype = "explosives";
                }

                if (casinoaccess.Index == 3)
                {
                    heisttype = "dumb";
                }


                // vaultaccess indexes 0 to 2 map to VaultApproach in the same way, and any other
                // index keeps the previous value.
                if (vaultaccess.Index == 0)
                {
                    VaultApproach = "hack";
                }

                if (vaultaccess.Index == 1)
                {
                    VaultApproach = "thermal";
                }

                if (vaultaccess.Index == 2)
                {
                    VaultApproach = "drill";
                }

                // Suits and keypadaccess are fixed values, not menu choices. The class field
                // progress starts at 150 here, where Yacht and the Series jobs start it at 0. All
                // of these are assigned before DiamondLoud is called.
                Suits = "boiler";
                keypadaccess = "keycards";
                Globals.progress = 1;
                progress = 150;
                DiamondLoud();
            }

            // Switches from the main menu to the car menu by toggling both menus.
            if (item == Vehicle)
            {
                mainMenu.RefreshIndex();
                mainMenu.Visible = !mainMenu.Visible;
                carmenu.RefreshIndex();
                carmenu.Visible = !carmenu.Visible;
            }

            // Every job branch has this shape: toggle the job menu, set Globals.progress to 1,
            // then call the job method. No job is started without Globals.progress being set to 1
            // first.
            if (item == Target)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                Lester();
            }

            if (item == Gerald)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                GeraldJob();
            }

            if (item == Noose)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                NooseJob();
            }

            if (item == briefcase)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                BriefcaseJob();
            }

            if (item == Distraction)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                Distract();
            }

            if (item == Simeon)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                Repo();
            }

            if (item == Bikes)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                BikeRepo();
            }

            if (item == Bicycle)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                BicycleRepo();
            }

            // Plays a scripted death sequence on the player character.
            if (item == kys)
            {

                mainMenu.RefreshIndex();
                mainMenu.Visible = !mainMenu.Visible;
                // These four flags hold the ped in place and keep it on the scripted animation, so
                // game events and ragdoll cannot interrupt it before Kill.
                Game.Player.Character.CanRagdoll = false;
                Game.Player.Character.FreezePosition = true;
                Game.Player.Character.AlwaysKeepTask = true;
                Game.Player.Character.BlockPermanentEvents = true;
                // One round of pistol ammo is given and the pistol is equipped, so the animation
                // plays with the weapon in hand.
                Game.Player.Character.Weapons.Give(WeaponHash.Pistol, 1, true, true);
                Game.Player.Character.Weapons.Select(WeaponHash.Pistol);
                Game.Player.Character.Task.PlayAnimation("mp_suicide", "pistol", 2.0f, -1, true, 1.0f);
                // The waits pause this script. The sound plays 750 ms into the animation, and the
                // ped is killed 100 ms after that.
                Wait(750);
                Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "Pimp_Gunshot", "CAR_STEAL_2_SOUNDSET", 1 }); //plays gunshot sound
                Wait(100);
                Game.Player.Character.Kill();
                Game.Player.Character.Health = 0;
                // The flags are set to fixed values afterwards, not to whatever they held before
                // the item was chosen. All tasks are then cleared at once.
                Game.Player.Character.AlwaysKeepTask = false;
                Game.Player.Character.BlockPermanentEvents = false;
                Game.Player.Character.CanRagdoll = true;
                Game.Player.Character.FreezePosition = false;
                Game.Player.Character.Task.ClearAllImmediately();
            }

            // Starts a job picked at random.
            if (item == Quick)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;               
                Random rnd = new Random();
                // Random.Next excludes its upper bound, so 17 gives sixteen outcomes with equal
                // odds of 1 in 16 each.
                int chance = rnd.Next(1, 17); //Chance will be 1-16
                
                // Only these sixteen methods can be chosen. Items such as humane, aircraft, yacht,
                // retrieval, Noose and Distraction are reached only from their own entries. Unlike
                // the Series entries below, this branch does not reset progress to 0 before
                // calling a Series job.
                if (chance == 1)
                {
                    Lester();
                }

                if (chance == 2)
                {
                    Repo();
                }

                if (chance == 3)
                {
                    BikeRepo();
                }

                if (chance == 4)
                {
                    BicycleRepo();
                }

                if (chance == 5)
                {
                    GangMeetups();
                }

                if (chance == 6)
                {
                    TugBoat();
                }

                if (chance == 7)
                {
                    PrisonBus();
                }

                if (chance == 8)
                {
                    Takedowns();
                }

                if (chance == 9)
                {
                    Hideouts();
                }

                if (chance == 10)
                {
                    Stock();
                }

                if (chance == 11)
                {
                    BriefcaseJob();
                }

                if (chance == 12)
                {
                    GeraldJob();
                }

                if (chance == 13)
                {
                    SeriesBikers();
                }

                if (chance == 14)
                {
                    SeriesWeed();
                }

                if (chance == 15)
                {
                    SeriesMeth();
                }

                if (chance == 16)
                {
                    SeriesFunding();
                }
            }

            // Opens the job menu from the main menu.
            if (item == startheist)
            {
                mainMenu.RefreshIndex();
                mainMenu.Visible = !mainMenu.Visible;
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
            }

            if (item == gangmeetups)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                GangMeetups();
            }

            if (item == humane)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                Humane();
            }

            if (item == aircraft)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                Aircraft();
            }

            if (item == tugboat)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                TugBoat();
            }

            if (item == prisonbus)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                PrisonBus();
            }

            if (item == vehicletakedowns)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                Takedowns();
            }

            // The retrieval item calls PaletoBay.
            if (item == retrieval)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                PaletoBay();
            }

            if (item == ganghideout)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                Hideouts();
            }

            // Yacht and the four Series jobs also reset the class field progress to 0. The other
            // job branches leave it as it was.
            if (item == yacht)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                progress = 0;
                Globals.progress = 1;
                Yacht();
            }

            if (item == Stockade)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                Stock();
            }

            if (item == Bikers)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                progress = 0;
                SeriesBikers();
            }

            if (item == Weed)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                progress = 0;
                SeriesWeed();
            }

            if (item == Meth)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                progress = 0;
                SeriesMeth();
            }

            if (item == Funding)
            {
                jobmenu.RefreshIndex();
                jobmenu.Visible = !jobmenu.Visible;
                Globals.progress = 1;
                progress = 0;
                SeriesFunding();
            }

            // These tests sit outside any item check, so every selection reapplies the mood chosen
            // in the express list. An index outside 0 to 8 sets no mood.
            if (express.Index == 0)
            {
                Function.Call(Hash.SET_FACIAL_IDLE_ANIM_OVERRIDE, new InputArgument[] { Game.Player.Character, "mood_Normal_1", 0 });
            }

            if (express.Index == 1)
            {
                Function.Call(Hash.SET_FACIAL_IDLE_ANIM_OVERRIDE, new InputArgument[] { Game.Player.Character, "mood_Angry_1", 0 });
            }

            if (express.Index == 2)
            {
                Function.Call(Hash.SET_FACIAL_IDLE_ANIM_OVERRIDE, new InputArgument[] { Game.Player.Character, "mood_Happy_1", 0 });
            }
            if (express.Index == 3)
            {
                Function.Call(Hash.SET_FACIAL_IDLE_ANIM_OVERRIDE, new InputArgument[] { Game.Player.Character, "mood_Injured_1", 0 });
            }

            if (express.Index == 4)
            {
                Function.Call(Hash.SET_FACIAL_IDLE_ANIM_OVERRIDE, new InputArgument[] { Game.Player.Character, "mood_stressed_1", 0 });
            }

            if (express.Index == 5)
            {
                Function.Call(Hash.SET_FACIAL_IDLE_ANIM_OVERRIDE, new InputArgument[] { Game.Player.Character, "mood_smug_1", 0 });
            }

            if (express.Index == 6)
            {
                Function.Call(Hash.SET_FACIAL_IDLE_ANIM_OVERRIDE, new InputArgument[] { Game.Player.Character, "mood_sulk_1", 0 });
            }

            if (express.Index == 7)
            {
                Function.Call(Hash.SET_FACIAL_IDLE_ANIM_OVERRIDE, new InputArgument[] { Game.Player.Character, "mood_sleeping_1", 0 });
            }

            if (express.Index == 8)
            {
                Function.Call(Hash.SET_FACIAL_IDLE_ANIM_OVERRIDE, new InputArgument[] { Game.Player.Character, "mood_drunk_1", 0 });
            }

            // Toggles a mask by swapping ped component slot 8, with different drawables for the
            // female model, Michael and Franklin. Any other model is unchanged.
            if (item == mask)
            {

                playermenu.RefreshIndex();
                playermenu.Visible = !mainMenu.Visible;
                // componentcheck is read once, before any branch changes slot 8. That way a mask
                // put on in one block is not taken off again by the next block in the same call.
                // Drawable 14 for the female model, 13 for Michael and 4 for Franklin counts as
                // masked.
                int componentcheck = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[] { Game.Player.Character, 8 });
                // Putting the mask on saves the current slot 2 drawable in hairid, caps the
                // maximum wanted level at 3 and lowers a current level above 1 by one. Example:
                // wanted level 3 becomes 2, and level 1 stays 1.
                if (Game.Player.Character.Model == PedHash.FreemodeFemale01 && Convert.ToInt32(componentcheck) != 14)
                {
                    hairid = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[] { Game.Player.Character, 2 });
                    Game.MaxWantedLevel = 3;

                    if (Game.Player.WantedLevel > 1)
                    {
                        Game.Player.WantedLevel = Game.Player.WantedLevel - 1;
                    }
                    if (Game.Player.Character.IsInVehicle() == false)
                    {
                        Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 0, true, false);                                          //gives the ped unarmed
                        Game.Player.Character.Task.PlayAnimation("mp_masks@on_foot", "put_on_mask", 100, 700, true, 1);  //plays animation
                        Wait(800);
                    }
                    // Slot 2 is replaced while the mask is on and is restored from hairid when the
                    // mask comes off.
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 2, 1, 0, 0 });
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 8, 14, 0, 0 });
                }

                // Taking the mask off sets the maximum wanted level back to 5 and puts back the
                // slot 2 drawable saved in hairid. hairid is a shared field, so if the mask was
                // not put on through this item, it holds whatever value was last saved.
                if (Game.Player.Character.Model == PedHash.FreemodeFemale01 && Convert.ToInt32(componentcheck) == 14)
                {
                    Game.MaxWantedLevel = 5;
                    if (Game.Player.Character.IsInVehicle() == false)
                    {
                        Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 0, true, false);                                          //gives the ped unarmed
                        Game.Player.Character.Task.PlayAnimation("mp_masks@on_foot", "put_on_mask", 100, 700, true, 1);  //plays animation
                        Wait(800);
                    }
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 2, hairid, 0, 0 });
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 8, 0, 0, 0 });
                }

                // Michael follows the same steps as the female model, with drawable 13 in slot 8
                // and 1 in slot 2. Here hairid is read after the wanted level change, which does
                // not affect the saved value.
                if (Game.Player.Character.Model == PedHash.Michael && Convert.ToInt32(componentcheck) != 13)
                {
                    Game.MaxWantedLevel = 3;

                    if (Game.Player.WantedLevel > 1)
                    {
                        Game.Player.WantedLevel = Game.Player.WantedLevel - 1;
                    }
                    hairid = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[] { Game.Player.Character, 2 });
                    if (Game.Player.Character.IsInVehicle() == false)
                    {
                        Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 0, true, false);                                          //gives the ped unarmed
                        Game.Player.Character.Task.PlayAnimation("mp_masks@on_foot", "put_on_mask", 100, 700, true, 1);  //plays animation
                        Wait(800);
                    }
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 2, 1, 0, 0 });
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 8, 13, 0, 0 });
                }

                if (Game.Player.Character.Model == PedHash.Michael && Convert.ToInt32(componentcheck) == 13)
                {
                    Game.MaxWantedLevel = 5;
                    if (Game.Player.Character.IsInVehicle() == false)
                    {
                        Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 0, true, false);                                          //gives the ped unarmed
                        Game.Player.Character.Task.PlayAnimation("mp_masks@on_foot", "put_on_mask", 100, 700, true, 1);  //plays animation
                        Wait(800);
                    }
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 2, hairid, 0, 0 });
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 8, 0, 0, 0 });
                }

                // Franklin uses drawable 4 in slot 8 and 0 in slot 2, with the same wanted level
                // cap and restore as the other models.
                if (Game.Player.Character.Model == PedHash.Franklin && Convert.ToInt32(componentcheck) != 4)
                {
                    Game.MaxWantedLevel = 3;

                    if (Game.Player.WantedLevel > 1)
                    {
                        Game.Player.WantedLevel = Game.Player.WantedLevel - 1;
                    }
                    hairid = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[] { Game.Player.Character, 2 });
                    if (Game.Player.Character.IsInVehicle() == false)
                    {
                        Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 0, true, false);                                          //gives the ped unarmed
                        Game.Player.Character.Task.PlayAnimation("mp_masks@on_foot", "put_on_mask", 100, 700, true, 1);  //plays animation
                        Wait(800);
                    }
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 2, 0, 0, 0 });
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 8, 4, 0, 0 });
                }

                if (Game.Player.Character.Model == PedHash.Franklin && Convert.ToInt32(componentcheck) == 4)
                {
                    Game.MaxWantedLevel = 5;
                    if (Game.Player.Character.IsInVehicle() == false)
                    {
                        Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 0, true, false);                                          //gives the ped unarmed
                        Game.Player.Character.Task.PlayAnimation("mp_masks@on_foot", "put_on_mask", 100, 700, true, 1);  //plays animation
                        Wait(800);
                    }
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 2, hairid, 0, 0 });
                    Function.Call(Hash.SET_PED_COMPONENT_VARIATION, new InputArgument[] { Game.Player.Character, 8, 0, 0, 0 });
                }

            }

            // Toggles the bag through GiveBag and RemoveBag.
            if (item == addbag)
            {
                // propindex is reused here for the slot 9 drawable. A value of 1 means the bag is
                // on and leads to RemoveBag, and any other value leads to GiveBag. Both tests read
                // this one stored value, so only one of them runs.
                propindex = Function.Call<int>(Hash.GET_PED_DRAWABLE_VARIATION, new InputArgument[] { Game.Player.Character, 9 });

                if (propindex != 1)
                {
                    GiveBag();
                }

                if (propindex == 1)
                {
                    RemoveBag();
                }
            }

            // Paid healing, priced at 2500.
            if (item == heal)
            {
                // Health 200 counts as full. As in the repair branch, the two notices are separate
                // ifs, so both can show together.
                if (Game.Player.Character.Health >= 200)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "On_Call_Player_Join", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1 }); //dlc beep 
                    UI.Notify("You already have full health.");
                }

                if (Game.Player.Money < 2500)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "On_Call_Player_Join", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1 }); //dlc beep 
                    UI.Notify("You don't have enough money to purchase health.");
                }

                // Example: with money 3000 and health 120, money drops to 500 and health becomes
                // 200. Health at or above 200 is never charged.
                if (Game.Player.Money >= 2500 && Game.Player.Character.Health < 200)
                {
                    mainMenu.RefreshIndex();
                    mainMenu.Visible = !mainMenu.Visible;
                    Game.Player.Money = Game.Player.Money - 2500;
                    Game.Player.Character.Health = 200;
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "CONFIRM_BEEP", "HUD_MINI_GAME_SOUNDSET", 1 });
                    UI.Notify("Full health successfully purchased.");
                }
            }

            // Same pattern as healing, with a limit of 100 and a price of 5000. Example: money
            // 8000 and armor 40 become money 3000 and armor 100.
            if (item == armour)
            {
                if (Game.Player.Character.Armor >= 100)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "On_Call_Player_Join", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1 }); //dlc beep 
                    UI.Notify("You already have full armor.");
                }

                if (Game.Player.Money < 5000)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "On_Call_Player_Join", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1 }); //dlc beep 
                    UI.Notify("You don't have enough money to purchase armor.");
                }

                if (Game.Player.Money >= 5000 && Game.Player.Character.Armor < 100)
                {
                    mainMenu.RefreshIndex();
                    mainMenu.Visible = !mainMenu.Visible;
                    Game.Player.Money = Game.Player.Money - 5000;
                    Game.Player.Character.Armor = 100;
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "CONFIRM_BEEP", "HUD_MINI_GAME_SOUNDSET", 1 });
                    UI.Notify("Full armor successfully purchased.");
                }
            }

            // Clearing a wanted level of 1 or more costs 50000 and sets it to 0. Example: money
            // 60000 at level 2 leaves money 10000 and level 0. Like the repair branch, the
            // low-money notice also sets the character's Alpha to 200.
            if (item == wanted)
            {
                if (Game.Player.WantedLevel < 1)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "On_Call_Player_Join", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1 }); //dlc beep 
                    UI.Notify("You are not wanted by the Cops.");
                }

                if (Game.Player.Money < 50000)
                {
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "On_Call_Player_Join", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1 }); //dlc beep 
                    UI.Notify("You don't have enough money to bribe the authorities.");
                    Game.Player.Character.Alpha = 200;

                }

                if (Game.Player.Money >= 50000 && Game.Player.WantedLevel >= 1)
                {

                    mainMenu.RefreshIndex();
                    mainMenu.Visible = !mainMenu.Visible;
                    Game.Player.Money = Game.Player.Money - 50000;
                    Game.Player.WantedLevel = 0;
                    Function.Call(Hash.PLAY_SOUND_FRONTEND, new InputArgument[] { -1, "CONFIRM_BEEP", "HUD_MINI_GAME_SOUNDSET", 1 });
                    UI.Notify("The authorities have been bribed for $50,000. Your wanted level has been removed.");
                }
            }

        }

    }
}
