using GTA;
using GTA.Math;
using GTA.Native;
using System;
using System.Collections.Generic;
using System.Linq;
using NativeUI;
using NAudio;
using System.Threading.Tasks;
using NAudio.Wave;


namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// This attaches a handler to carmenu.OnItemSelect. The handler reads every list's index on
        /// any selection, so picking one item reapplies the radio, lights, engine, neon and door
        /// settings together.
        /// </summary>
        void VehicleController()
        {
            carmenu.OnItemSelect += delegate
            {
                if (radio.Index == 0) Game.Player.Character.CurrentVehicle.IsRadioEnabled = true;
                // The radio is switched off only when the radio item itself is the selected one;
                // every other setting here applies no matter which item was chosen.
                if (radio.Index == 1 && radio.Selected) Game.Player.Character.CurrentVehicle.IsRadioEnabled = false;
                if (headlights.Index == 0) Game.Player.Character.CurrentVehicle.LightsOn = true;
                if (headlights.Index == 1) Game.Player.Character.CurrentVehicle.LightsOn = false;
                if (Engine.Index == 0) Game.Player.Character.CurrentVehicle.EngineRunning = true;
                if (Engine.Index == 1) Game.Player.Character.CurrentVehicle.EngineRunning = false;
                // Neon uses index 1 for on and 0 for off, the reverse of the radio, headlight and
                // engine lists, where 0 means on.
                if (Neon.Index == 1)
                {
                    Game.Player.Character.CurrentVehicle.SetNeonLightsOn(VehicleNeonLight.Back, true);
                    Game.Player.Character.CurrentVehicle.SetNeonLightsOn(VehicleNeonLight.Front, true);
                    Game.Player.Character.CurrentVehicle.SetNeonLightsOn(VehicleNeonLight.Left, true);
                    Game.Player.Character.CurrentVehicle.SetNeonLightsOn(VehicleNeonLight.Right, true);
                }
                if (Neon.Index == 0)
                {
                    Game.Player.Character.CurrentVehicle.SetNeonLightsOn(VehicleNeonLight.Back, false);
                    Game.Player.Character.CurrentVehicle.SetNeonLightsOn(VehicleNeonLight.Front, false);
                    Game.Player.Character.CurrentVehicle.SetNeonLightsOn(VehicleNeonLight.Left, false);
                    Game.Player.Character.CurrentVehicle.SetNeonLightsOn(VehicleNeonLight.Right, false);
                }
                // Door index 0 closes all six doors, indexes 1 to 6 each act on a single door, and
                // 7 opens all six. Any other index leaves the doors alone.
                if (doors.Index == 0)
                {
                    Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.BackLeftDoor, false);
                    Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.BackRightDoor, false);
                    Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.FrontLeftDoor, false);
                    Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.FrontRightDoor, false);
                    Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.Hood, false);
                    Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.Trunk, false);
                }
                if (doors.Index == 1)
                {
                    if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.FrontLeftDoor) == false)
                        Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.FrontLeftDoor, true, false);
                    else if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.FrontLeftDoor) == true)
                        Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.FrontLeftDoor, false);
                }
                if (doors.Index == 2)
                {
                    if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.FrontRightDoor) == false)
                        Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.FrontRightDoor, true, false);
                    else if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.FrontRightDoor) == true)
                        Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.FrontRightDoor, false);
                }
                if (doors.Index == 3)
                {
                    if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.BackLeftDoor) == false)
                        Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.BackLeftDoor, true, false);
                    else if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.BackLeftDoor) == true)
                        Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.BackLeftDoor, false);
                }
                if (doors.Index == 4)
                {
                    if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.BackRightDoor) == false)
                        Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.BackRightDoor, true, false);
                    else if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.BackRightDoor) == true)
                        Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.BackRightDoor, false);
                }
                if (doors.Index == 5)
                {
                    if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.Trunk) == false)
                        Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.Trunk, true, false);
                    else if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.Trunk) == true)
                        Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.Trunk, false);
                }
                if (doors.Index == 6)
                {
                    if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.Hood) == false)
                        Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.Hood, true, false);
                    else if (Game.Player.Character.CurrentVehicle.IsDoorOpen(VehicleDoor.Hood) == true)
                        Game.Player.Character.CurrentVehicle.CloseDoor(VehicleDoor.Hood, false);
                }
                if (doors.Index == 7)
                {
                    Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.BackLeftDoor, true, false);
                    Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.BackRightDoor, true, false);
                    Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.FrontLeftDoor, true, false);
                    Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.FrontRightDoor, true, false);
                    Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.Hood, true, false);
                    Game.Player.Character.CurrentVehicle.OpenDoor(VehicleDoor.Trunk, true, false);
                }

            };
        }
        private void OnTick(object sender, EventArgs e)
        {
      
            // The handler uses CurrentVehicle with no null check, so the vehicle submenu is closed
            // as soon as the player is on foot.
            if (!Game.Player.Character.IsInVehicle() && carmenu.Visible == true) carmenu.Visible = !carmenu.Visible;
            // The Vehicle entry is listed only while the player is in a vehicle. The Contains
            // checks keep it from being added twice or removed when absent.
            if (!Game.Player.Character.IsInVehicle() && mainMenu.MenuItems.Contains(Vehicle)) mainMenu.MenuItems.Remove(Vehicle);
            if (Game.Player.Character.IsInVehicle() && !mainMenu.MenuItems.Contains(Vehicle)) mainMenu.AddItem(Vehicle);

            // The startheist entry is listed only while Globals.progress is 0 and removed at 1.
            // Any other value leaves the list unchanged.
            if (Globals.progress == 1 && mainMenu.MenuItems.Contains(startheist)) mainMenu.MenuItems.Remove(startheist);
            if (Globals.progress == 0 && !mainMenu.MenuItems.Contains(startheist)) mainMenu.AddItem(startheist);
            // The EMP checkbox is applied outside a job too, as TickWhile applies it inside one.
            ApplyEmp();
            // nightenabled and thermalenabled hold the state last applied, so each effect and its
            // sound fire once per change of the checkbox rather than on every tick.
            if (night.Checked == true && nightenabled == false)
            {
                // Checking night vision unchecks thermal, so the thermal off-branch below also
                // runs later in this same tick when thermal was on, and leaves night vision on.
                thermal.Checked = false;
                nightenabled = true;
                Function.Call((Hash)0x67C540AA08E4A6F5, -1, "THERMAL_VISION_GOGGLES_ON_MASTER", 0, 1);
                Function.Call(Hash.SET_NIGHTVISION, true);
            }

            if (night.Checked == false && nightenabled == true)
            {
                nightenabled = false;
                Function.Call((Hash)0x67C540AA08E4A6F5, -1, "THERMAL_VISION_GOGGLES_OFF_MASTER", 0, 1);
                Function.Call(Hash.SET_NIGHTVISION, false);

            }
            if (thermal.Checked == true && thermalenabled == false)
            {
                // Checking thermal unchecks night vision. The night off-branch above has already
                // run for this tick, so it takes effect on the next tick.
                night.Checked = false;
                thermalenabled = true;
                Function.Call((Hash)0x67C540AA08E4A6F5, -1, "THERMAL_VISION_GOGGLES_ON_MASTER", 0, 1);
                Game.ThermalVision = true;

            }
            if (thermal.Checked == false && thermalenabled == true)
            {
                thermalenabled = false;
                Game.ThermalVision = false;
                Function.Call((Hash)0x67C540AA08E4A6F5, -1, "THERMAL_VISION_GOGGLES_OFF_MASTER", 0, 1);
                if (night.Checked == false)
                    Function.Call(Hash.SET_NIGHTVISION, false);

            }
            // Passive mode is offered only with no wanted level, and its entry is removed as soon
            // as the wanted level reaches 1.
            if (Game.Player.WantedLevel >= 1 && mainMenu.MenuItems.Contains(passive)) mainMenu.MenuItems.Remove(passive);
            if (Game.Player.WantedLevel < 1 && !mainMenu.MenuItems.Contains(passive)) mainMenu.AddItem(passive);

            // An alpha of exactly 170 marks that passive mode was applied, so this restore runs
            // once after unchecking. If the alpha was changed elsewhere, the restore is skipped.
            if (passive.Checked == false && Game.Player.Character.Alpha == 170)
            {
                Game.Player.IsInvincible = false;
                Game.Player.Character.Alpha = 500;
                Game.Player.IgnoredByEveryone = false;
                Game.Player.IgnoredByPolice = false;
                Game.Player.Character.IsCollisionProof = false;
                Game.Player.Character.IsMeleeProof = false;
                Game.Player.Character.IsPersistent = false;
                Game.Player.Character.CanBeTargetted = true;
            }
            // This block runs on every tick while the box is checked. The wanted level is forced
            // back to 0 each frame, and the Function.Call list below is repeated each frame.
            if (passive.Checked == true)
            {
                Game.Player.Character.IsCollisionProof = true;
                Game.Player.Character.IsMeleeProof = true;
                Game.Player.Character.IsPersistent = true;
                Game.Player.Character.CanBeTargetted = false;
                // This forces the unarmed weapon each tick, so no weapon can be held in passive
                // mode.
                Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 2, true, true);
                Game.Player.IgnoredByPolice = true;
                Game.Player.IsInvincible = true;
                Game.Player.WantedLevel = 0;
                Game.Player.IgnoredByEveryone = true;
                // 170 is the marker value that the restore check above looks for.
                Game.Player.Character.Alpha = 170;
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 37);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 53);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 54);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 261);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 262);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 12);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 13);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 14);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 15);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 16);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 17);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 24);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 25);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 140);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 141);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 142);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 44);
                Function.Call((Hash)0xFE99B66D079CF6BC, 2, 157);
            }
            // Menus are drawn and take input only when ProcessMenus is called each tick. The
            // null-conditional skips this while the pool is null.
            modMenuPool?.ProcessMenus();
            // Holding Sprint and pressing FrontendLeft toggles the main menu. The just-pressed
            // check fires once per press, so holding the keys does not make the menu flicker.
            if (Game.IsControlPressed(2, GTA.Control.Sprint) && Game.IsControlJustPressed(2, GTA.Control.FrontendLeft))
            {
                // The selection is reset before the menu is shown or hidden.
                mainMenu.RefreshIndex();
                mainMenu.Visible = !(mainMenu.Visible);
            }
            // Sprint with FrontendRight plays the gesture chosen in gest. It works only on foot,
            // unarmed, out of water and cover, alive and in control. Indexes outside 0 to 23 do
            // nothing.
            if (Game.IsControlPressed(2, GTA.Control.Sprint) && Game.IsControlJustPressed(2, GTA.Control.FrontendRight) && !Game.Player.Character.IsSwimming && Game.Player.Character.IsOnFoot && Game.Player.CanStartMission && Game.Player.IsAlive && Game.Player.IsPlaying && Game.Player.Character.Weapons.Current.Hash == WeaponHash.Unarmed && (!Game.Player.Character.IsInCover()) && (!Game.Player.Character.IsInWater) && Game.Player.CanControlCharacter)
            {

                if (gest.Index == 0)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@finger", "finger", 2.0f, 4000, true, 1f);
                }
                if (gest.Index == 1)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@air_shagging", "air_shagging", 2.0f, 3000, true, 1f);
                }
                if (gest.Index == 2)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@face_palm", "face_palm", 2.0f, 3000, true, 1f);
                }
                if (gest.Index == 3)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@air_guitar", "air_guitar", 2.0f, 6000, true, 1f);
                }
                if (gest.Index == 4)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@air_synth", "air_synth", 2.0f, 6000, true, 1f);
                }
                if (gest.Index == 5)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@blow_kiss", "blow_kiss", 2.0f, 3000, true, 1f);
                }
                if (gest.Index == 6)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@chicken_taunt", "chicken_taunt", 2.0f, 6000, true, 1f);
                }
                if (gest.Index == 7)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@find_the_fish", "find_the_fish", 2.0f, 6000, true, 1f);
                }
                if (gest.Index == 8)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@freakout", "freakout", 2.0f, 6000, true, 1f);
                }
                if (gest.Index == 9)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@jazz_hands", "jazz_hands", 2.0f, 5000, true, 1f);
                }
                if (gest.Index == 10)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@peace", "peace", 2.0f, 6000, true, 1f);
                }
                if (gest.Index == 11)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@slow_clap", "slow_clap", 2.0f, 5000, true, 1f);
                }
                if (gest.Index == 12)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@thumbs_up", "thumbs_up", 2.0f, 5000, true, 1f);
                }
                if (gest.Index == 13)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@wank", "wank", 2.0f, 2500, true, 1f);
                }
                if (gest.Index == 14)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationfemale@bro_love", "bro_love", 2.0f, 5000, true, 1f);

                }
                if (gest.Index == 15)
                {

                    // Unlike the other entries, this starts a scenario rather than a timed
                    // animation, so no duration is passed.
                    Game.Player.Character.Task.StartScenario("WORLD_HUMAN_SMOKING");

                }
                if (gest.Index == 16)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@salute", "salute", 2.0f, 3000, true, 1f);

                }
                if (gest.Index == 17)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@shush", "shush", 2.0f, 4000, true, 1f);

                }
                if (gest.Index == 18)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@dock", "dock", 2.0f, 6500, true, 1f);

                }
                if (gest.Index == 19)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@no_way", "no_way", 2.0f, 5000, true, 1f);

                }
                if (gest.Index == 20)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@raining_cash", "raining_cash", 2.0f, 4000, true, 1f);

                }
                if (gest.Index == 21)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intselfiethe_bird", "idle_a", 2.0f, 2000, true, 1f);

                }
                if (gest.Index == 22)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intupperv_sign", "enter", 2.0f, 2000, true, 1f);
                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intupperv_sign", "idle_a", 2.0f, 2000, true, 1f);
                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intupperv_sign", "exit", 2.0f, 2000, true, 1f);

                }
                if (gest.Index == 23)
                {

                    Game.Player.Character.Task.PlayAnimation("anim@mp_player_intuppershush", "idle_a", 2.0f, 2000, true, 1f);

                }
            }
        }
        /// <summary>
        /// This rebuilds the saved outfit on whichever ped the player controls now.
        /// </summary>
        void SavedClothes()
        {
            // The handle is cached once, and every component call below uses it.
            pedHandle = Game.Player.Character.Handle;
            // The ped is reset to default clothes first. Slots 0 to 12 are then each overwritten
            // with their saved outfitdraw value, so any slot not set below keeps its default.
            Game.Player.Character.SetDefaultClothes();
            // Each call passes the slot number and its saved value. The trailing zeros are the
            // same for every slot, so only the saved value differs between slots.
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 0, outfitdraw0, 0, 0); //0 - Face 
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 1, outfitdraw1, 0, 0); //1 - Mask
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 2, outfitdraw2, 0, 0); //2 - Hair
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 3, outfitdraw3, 0, 0); //3 - Torso
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 4, outfitdraw4, 0, 0); //4 - Legs
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 5, outfitdraw5, 0, 0); //5 - Hands
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 6, outfitdraw6, 0, 0); //6 - Feet
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 7, outfitdraw7, 0, 0); //7 - Glasses, Scarf, Necklace, Ties
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 8, outfitdraw8, 0, 0); //8 - T-Shirt, Undershirt, Vest
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 9, outfitdraw9, 0, 0); //9 - Armors, Badges
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 10, outfitdraw10, 0, 0); //10 - Decals
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 11, outfitdraw11, 0, 0); //11 - Jacket, Shirt
            Function.Call((Hash)0x262B14F48D29DE80, pedHandle, 12, outfitdraw12, 0, 0);

            // Only these two models get the extra call, each with its own value (10 or 8). Any
            // other model skips both calls.
            if (Game.Player.Character.Model == (Model)225514697)
            {
                Function.Call((Hash)0x93376B65A266EB5F, Game.Player.Character, 0, 10, 0, 0);
            }
            if (Game.Player.Character.Model == (Model)(-1686040670))
            {
                Function.Call((Hash)0x93376B65A266EB5F, Game.Player.Character, 0, 8, 0, 0);
            }
        }
    }
}
