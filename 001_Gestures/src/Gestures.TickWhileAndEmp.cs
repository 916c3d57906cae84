/*
 * Runs the per-tick upkeep for the mod menu and the player. It keeps conditional menu items in
 * step with game state, turns checkboxes into game effects, and starts gestures from a key combo.
 * TickWhile drives the sequence and calls ApplyEmp partway through, before it feeds the menu pool
 * and reads input. Most toggles fire only when a box changes: Checked is compared with a private
 * bool (nightenabled, thermalenabled, empenabled), so sounds and native calls run on the tick of
 * the change and the bool is updated in the same step. Passive mode instead reapplies its settings
 * on every tick and treats a character alpha of 170 as its on-marker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GTA;
using GTA.Math;
using GTA.Native;
using NativeUI;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Every block is re-evaluated on each call. The Contains checks and the enabled flags mean
        /// repeated calls add a menu item or play a sound only once per change. Order matters,
        /// because some blocks change a checkbox or value that a later block reads in the same
        /// call.
        /// </summary>
        private void TickWhile()
        {
            // Leaving a vehicle hides carmenu if it is open. The next two blocks drop or restore
            // the Vehicle item, so the item is present exactly while the player is in a vehicle.
            // The Contains guards stop repeated ticks from adding it twice.
            if (!GTA.Game.Player.Character.IsInVehicle() && carmenu.Visible == true) carmenu.Visible = !carmenu.Visible;
            if (!GTA.Game.Player.Character.IsInVehicle() && mainMenu.MenuItems.Contains(Vehicle))
            {
                mainMenu.MenuItems.Remove(Vehicle);
            }
            if (GTA.Game.Player.Character.IsInVehicle() && !mainMenu.MenuItems.Contains(Vehicle))
            {
                mainMenu.AddItem(Vehicle);
            }

            // startheist is shown only at progress 0 and removed at 1. Any other progress value
            // changes nothing, so the item keeps whatever state it had last.
            if (Globals.progress == 1)
            {
                if (mainMenu.MenuItems.Contains(startheist))
                {
                    mainMenu.MenuItems.Remove(startheist);
                }
            }
            if (Globals.progress == 0)
            {
                if (!mainMenu.MenuItems.Contains(startheist))
                {
                    mainMenu.AddItem(startheist);
                }
            }

            // ApplyEmp runs before the vision toggles and the menu pool, so an EMP change takes
            // effect on the same tick the checkbox flips.
            ApplyEmp();

            // Night and thermal exclude each other through their checkboxes. Worked case: night is
            // checked while thermal is active. This block unchecks thermal. The thermal-off block
            // further down then sees Checked false with thermalenabled true in the same tick. It
            // turns thermal off and leaves night vision on, because night is checked.
            if (night.Checked == true && nightenabled == false)
            {
                thermal.Checked = false;
                nightenabled = true;
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "THERMAL_VISION_GOGGLES_ON_MASTER", 0, 1);
                Function.Call(Hash.SET_NIGHTVISION, true);
            }
            if (night.Checked == false && nightenabled == true)
            {
                nightenabled = false;
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "THERMAL_VISION_GOGGLES_OFF_MASTER", 0, 1);
                Function.Call(GTA.Native.Hash.SET_NIGHTVISION, false);
            }

            // Reverse case: checking thermal while night is active unchecks night here. The
            // night-off block has already run this tick, so its sound and the SET_NIGHTVISION
            // false call happen on the following tick.
            if (thermal.Checked == true && thermalenabled == false)
            {
                night.Checked = false;
                thermalenabled = true;
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "THERMAL_VISION_GOGGLES_ON_MASTER", 0, 1);
                GTA.Game.ThermalVision = true;
            }
            // Turning thermal off also clears night vision unless night is checked. Unchecking
            // thermal alone therefore leaves neither mode active.
            if (thermal.Checked == false && thermalenabled == true)
            {
                thermalenabled = false;
                GTA.Game.ThermalVision = false;
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "THERMAL_VISION_GOGGLES_OFF_MASTER", 0, 1);
                if (night.Checked == false)
                    Function.Call(GTA.Native.Hash.SET_NIGHTVISION, false);
            }

            // The passive item is hidden while the player has any wanted level. The passive block
            // below sets the wanted level to 0. So if a wanted level appears while passive is
            // checked, this tick removes the item, the passive block clears the level, and the
            // next tick adds the item back.
            if (Game.Player.WantedLevel >= 1 && mainMenu.MenuItems.Contains(passive))
            {
                mainMenu.MenuItems.Remove(passive);
            }
            if (Game.Player.WantedLevel < 1 && !mainMenu.MenuItems.Contains(passive))
            {
                mainMenu.AddItem(passive);
            }

            // Alpha 170 is the value the passive block writes, so it marks that passive was on.
            // This reset runs when the box is cleared and writes a different alpha, so it does not
            // repeat on later ticks. If anything else sets alpha to exactly 170 while passive is
            // unchecked, this reset runs too.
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

            // While the box stays checked these settings are written again on every tick,
            // including the unarmed weapon and the wanted level of 0. Anything the game changes
            // between ticks is overwritten on the next one.
            if (passive.Checked == true)
            {
                Game.Player.Character.IsCollisionProof = true;
                Game.Player.Character.IsMeleeProof = true;
                Game.Player.Character.IsPersistent = true;
                Game.Player.Character.CanBeTargetted = false;
                Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 2, true, true);
                Game.Player.IgnoredByPolice = true;
                Game.Player.IsInvincible = true;
                Game.Player.WantedLevel = 0;
                Game.Player.IgnoredByEveryone = true;
                Game.Player.Character.Alpha = 170;

                // These control actions are disabled again on each tick the passive branch runs,
                // not once on activation. Clearing the box stops the calls, and the reset block
                // above does not re-enable anything itself.
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 37);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 53);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 54);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 261);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 262);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 12);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 13);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 14);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 15);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 16);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 17);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 24);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 25);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 140);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 141);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 142);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 44);
                Function.Call(Hash.DISABLE_CONTROL_ACTION, 2, 157);
            }

            // Menus are processed after all state changes above. Items added or removed this tick
            // are already in place when the pool handles them.
            if (modMenuPool != null)
            {
                modMenuPool.ProcessMenus();
            }

            // Holding Sprint and pressing FrontendLeft toggles the main menu. IsControlJustPressed
            // makes this fire once per press, not on every tick the key is held. RefreshIndex runs
            // before the visibility flip.
            if (Game.IsControlPressed(2, GTA.Control.Sprint) && Game.IsControlJustPressed(2, GTA.Control.FrontendLeft))
            {
                mainMenu.RefreshIndex();
                mainMenu.Visible = !mainMenu.Visible;
            }

            // A gesture starts on Sprint plus FrontendRight only when every nested check passes:
            // not swimming, on foot, allowed to start a mission, alive, playing, unarmed, not in
            // cover, not in water, and able to control the character. If any check fails, the
            // press is ignored and nothing is shown.
            if (Game.IsControlPressed(2, GTA.Control.Sprint) && Game.IsControlJustPressed(2, GTA.Control.FrontendRight))
            {
                if (Game.Player.Character.IsSwimming == false)
                {
                    if (Game.Player.Character.IsOnFoot == true)
                    {
                        if (Game.Player.CanStartMission == true)
                        {
                            if (Game.Player.IsAlive == true)
                            {
                                if (Game.Player.IsPlaying == true)
                                {
                                    if (Game.Player.Character.Weapons.Current.Hash == WeaponHash.Unarmed)
                                    {
                                        if (Game.Player.Character.IsInCover() == false)
                                        {
                                            if (Game.Player.Character.IsInWater == false)
                                            {
                                                if (Game.Player.CanControlCharacter == true)
                                                {
                                                    // gest.Index selects the gesture. Indexes 0 through
                                                    // 23 are handled, and any other value plays nothing.
                                                    // The integer after the speed argument is the play
                                                    // time in milliseconds, for example 4000 here and
                                                    // 2500 at index 13.
                                                    if (gest.Index == 0)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@finger", "finger", 2f, 4000, true, 1f);

                                                    if (gest.Index == 1)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@air_shagging", "air_shagging", 2f, 3000, true, 1f);

                                                    if (gest.Index == 2)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@face_palm", "face_palm", 2f, 3000, true, 1f);

                                                    if (gest.Index == 3)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@air_guitar", "air_guitar", 2f, 6000, true, 1f);

                                                    if (gest.Index == 4)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@air_synth", "air_synth", 2f, 6000, true, 1f);

                                                    if (gest.Index == 5)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@blow_kiss", "blow_kiss", 2f, 3000, true, 1f);

                                                    if (gest.Index == 6)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@chicken_taunt", "chicken_taunt", 2f, 6000, true, 1f);

                                                    if (gest.Index == 7)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@find_the_fish", "find_the_fish", 2f, 6000, true, 1f);

                                                    if (gest.Index == 8)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@freakout", "freakout", 2f, 6000, true, 1f);

                                                    if (gest.Index == 9)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@jazz_hands", "jazz_hands", 2f, 5000, true, 1f);

                                                    if (gest.Index == 10)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@peace", "peace", 2f, 6000, true, 1f);

                                                    if (gest.Index == 11)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@slow_clap", "slow_clap", 2f, 5000, true, 1f);

                                                    if (gest.Index == 12)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@thumbs_up", "thumbs_up", 2f, 5000, true, 1f);

                                                    if (gest.Index == 13)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@wank", "wank", 2f, 2500, true, 1f);

                                                    if (gest.Index == 14)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationfemale@bro_love", "bro_love", 2f, 5000, true, 1f);

                                                    // Index 15 starts a world scenario instead of a
                                                    // timed animation, so no duration is passed.
                                                    if (gest.Index == 15)
                                                        Game.Player.Character.Task.StartScenario("WORLD_HUMAN_SMOKING");

                                                    if (gest.Index == 16)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@salute", "salute", 2f, 3000, true, 1f);

                                                    if (gest.Index == 17)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@shush", "shush", 2f, 4000, true, 1f);

                                                    if (gest.Index == 18)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@dock", "dock", 2f, 6500, true, 1f);

                                                    if (gest.Index == 19)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@no_way", "no_way", 2f, 5000, true, 1f);

                                                    if (gest.Index == 20)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intcelebrationmale@raining_cash", "raining_cash", 2f, 4000, true, 1f);

                                                    if (gest.Index == 21)
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intselfiethe_bird", "idle_a", 2f, 2000, true, 1f);

                                                    // Index 22 issues three PlayAnimation calls on one
                                                    // tick, for the enter, idle_a and exit clips of the
                                                    // same dictionary, each with a 2000 duration.
                                                    if (gest.Index == 22)
                                                    {
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intupperv_sign", "enter", 2f, 2000, true, 1f);
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intupperv_sign", "idle_a", 2f, 2000, true, 1f);
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intupperv_sign", "exit", 2f, 2000, true, 1f);
                                                    }

                                                    if (gest.Index == 23)
                                                    {
                                                        Game.Player.Character.Task.PlayAnimation("anim@mp_player_intuppershush", "idle_a", 2f, 2000, true, 1f);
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

        /// <summary>Applies the EMP checkbox: the blackout and the guards' short sight range, or their end.</summary>
        private void ApplyEmp()
        {
            // This block runs only when the box goes from unchecked to checked. empenabled then
            // stays true, so later ticks skip the block until the box is cleared.
            if (emp.Checked == true && empenabled == false)
            {
                // black2 is set the first time the EMP turns on, and this method never clears it.
                // So blackout.wav plays only on the first activation, while empon.wav plays on
                // every activation.
                if (black2 == false)
                {
                    PlaySound(@"scripts/AIOMenu/speech/casino/blackout.wav", 0.5f);

                    black2 = true;
                }

                empenabled = true;

                GTA.World.SetBlackout(true);

                PlaySound(@"scripts/AIOMenu/emp/empon.wav", 0.5f);

                // Each of the 33 handles g1 through g33 gets a seeing range of 15. Any handle
                // added here needs a matching line in the off block, or it keeps the value 15
                // after the EMP ends.
                Function.Call(Hash.SET_PED_SEEING_RANGE, g1, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g2, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g3, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g4, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g5, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g6, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g7, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g8, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g9, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g10, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g11, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g12, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g13, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g14, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g15, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g16, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g17, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g18, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g19, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g20, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g21, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g22, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g23, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g24, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g25, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g26, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g27, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g28, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g29, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g30, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g31, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g32, 15f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g33, 15f);
            }
            // Turning the EMP off plays empoff.wav, lifts the blackout and sets the same 33
            // handles to a seeing range of 100000. This block is also edge-triggered, so it runs
            // once per uncheck.
            if (emp.Checked == false && empenabled == true)
            {
                PlaySound(@"scripts/AIOMenu/emp/empoff.wav", 0.5f);

                empenabled = false;
                GTA.World.SetBlackout(false);

                Function.Call(Hash.SET_PED_SEEING_RANGE, g1, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g2, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g3, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g4, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g5, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g6, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g7, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g8, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g9, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g10, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g11, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g12, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g13, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g14, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g15, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g16, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g17, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g18, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g19, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g20, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g21, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g22, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g23, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g24, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g25, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g26, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g27, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g28, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g29, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g30, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g31, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g32, 100000f);
                Function.Call(Hash.SET_PED_SEEING_RANGE, g33, 100000f);
            }
        }
    }
}
