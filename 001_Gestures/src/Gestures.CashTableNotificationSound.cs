/*
 * Runs a networked synchronised table-grab animation for a ped and a bag, optionally with a cart.
 * With a cart, it also shows a hidden cash prop in the player's left hand and adds to a running
 * take on cash animation events. If the scene phase stays at zero after twenty frames, the scene
 * is replayed once, guarded by _cashGrabRetrying. Separate helpers post a picture notification and
 * play frontend sounds plus a WAV file.
 */
using System.IO;
using GTA;
using GTA.Math;
using GTA.Native;
using NativeUI;
using NAudio.Wave;
using NAudio.Dmo;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Set only while the single retry call runs, so a retry that also fails does not start
        /// another retry.
        /// </summary>
        private bool _cashGrabRetrying;

        private void CreateCashTableBlockingGrabbingScene(Ped ped, PosInfo pos, string type, Prop cart = null)
        {
            // The scene sits at pos and is rotated only about Z by the heading.
            var netScene = Function.Call<int>(Hash.NETWORK_CREATE_SYNCHRONISED_SCENE, pos.Position.X, pos.Position.Y, pos.Position.Z, 0f, 0f, pos.Heading, 2);
            Function.Call(Hash.NETWORK_ADD_PED_TO_SYNCHRONISED_SCENE, ped, netScene, LoadDict("anim@scripted@heist@ig1_table_grab@cash@male@"), type, 8f, -8f, 3341, 16, 1148846080, 0);
            // The bag plays the ped's clip name with "_bag" appended, from the same dictionary.
            Function.Call(Hash.NETWORK_ADD_ENTITY_TO_SYNCHRONISED_SCENE, _bagProp, netScene, type + "_bag", LoadDict("anim@scripted@heist@ig1_table_grab@cash@male@"), 8f, -8f, 0, 1148846080);
            // The retry passes no cart, so a retried scene has no cash prop and adds nothing to
            // the take.
            if (cart != null)
            {
                var model = new Model("h4_prop_h4_cash_stack_01a");
                model.Request(10000);
                // The prop starts hidden, frozen and without collision and is attached to the left
                // hand, so it appears in the hand only when CASH_APPEAR fires.
                _thermiteProp = World.CreateProp(model, Game.Player.Character.Position, false, false);
                _thermiteProp.FreezePosition = true;
                _thermiteProp.HasCollision = false;
                _thermiteProp.IsInvincible = true;
                _thermiteProp.IsVisible = false;
                model.MarkAsNoLongerNeeded();
                Function.Call(Hash.ATTACH_ENTITY_TO_ENTITY, _thermiteProp, Game.Player.Character, Game.Player.Character.GetBoneIndex(Bone.PH_L_Hand), 0f, 0f, 0f, 0f,
                    0f, 0f, 0, 0, 0, false, 2, true);
                Function.Call(Hash.NETWORK_ADD_ENTITY_TO_SYNCHRONISED_SCENE, cart, netScene, "grab_cash", LoadDict("anim@scripted@heist@ig1_table_grab@cash@male@"), 8f, -8f, 0, 1148846080);
            }
            Function.Call(Hash.NETWORK_START_SYNCHRONISED_SCENE, netScene);
            int frames = 0;
            bool error = false;
            // Blocks the script, yielding one frame per pass, until the scene phase reaches 1.
            while (Function.Call<float>(Hash.NETWORK_GET_SYNCHRONISED_SCENE_PHASE, netScene) < 1f)
            {
                Script.Yield();
                if (cart != null)
                {
                    if (Function.Call<bool>(Hash.HAS_ANIM_EVENT_FIRED, Game.Player.Character, Function.Call<int>(Hash.GET_HASH_KEY, "CASH_APPEAR")))
                    {
                        if (!_thermiteProp.IsVisible)
                        {
                            _thermiteProp.IsVisible = true;
                        }
                    }
                    if (Function.Call<bool>(Hash.HAS_ANIM_EVENT_FIRED, Game.Player.Character, Function.Call<int>(Hash.GET_HASH_KEY, "RELEASE_CASH_DESTROY")))
                    {
                        // The visibility check counts each stack once: the take grows only when a
                        // visible prop is hidden, so repeated RELEASE_CASH_DESTROY firings add
                        // nothing until CASH_APPEAR shows it again; two stacks add 33560.
                        if (_thermiteProp.IsVisible)
                        {
                            _thermiteProp.IsVisible = false;
                            _take += 16780;
                            // The old bar is removed before the new one is added, so the pool
                            // keeps a single TAKE bar.
                            myPool.Remove(myTextBar);
                            myTextBar = new TextTimerBar("TAKE:", "~g~$" + _take);
                            myPool.Add(myTextBar);
                            Function.Call(Hash.REQUEST_SCRIPT_AUDIO_BANK, "HUD_FRONTEND_CUSTOM_SOUNDSET", 1);
                            Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "ROBBERY_MONEY_TOTAL", "HUD_FRONTEND_CUSTOM_SOUNDSET", 1);
                        }
                    }
                }
                frames++;
                // After more than 20 frames, a phase still exactly 0 means the scene never
                // started; the prop is deleted and the loop ends.
                if (frames > 20 && Function.Call<float>(Hash.NETWORK_GET_SYNCHRONISED_SCENE_PHASE, netScene) == 0)
                {
                    if (_thermiteProp != null) _thermiteProp.Delete();
                    error = true;
                    break;
                }
            }
            // After the retry returns, the code falls through to clean up and stop this first
            // scene as well.
            if (error && !_cashGrabRetrying)
            {
                _cashGrabRetrying = true;
                CreateCashTableBlockingGrabbingScene(ped, pos, type);
                _cashGrabRetrying = false;
            }
            if (_thermiteProp != null) _thermiteProp.Delete();

            Function.Call(Hash.NETWORK_STOP_SYNCHRONISED_SCENE, netScene);
        }

        private void SendPictureNotification(string body, string pic, int flash, int iconType, string sender, string subject)
        {
            Function.Call(Hash._SET_NOTIFICATION_TEXT_ENTRY, "STRING");
            Function.Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, body);
            // pic is passed as both the texture dictionary and the texture name.
            Function.Call(Hash._SET_NOTIFICATION_MESSAGE_CLAN_TAG_2, pic, pic, flash, iconType, sender, subject, 1.0f);
            Function.Call(Hash._DRAW_NOTIFICATION, false, true);
        }

        public static void PlaySound(string path, float volume)
        {
            
            // Nothing plays, frontend sounds included, when the file is missing.
            if (System.IO.File.Exists(path))
            {
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Start_Squelch", "CB_RADIO_SFX");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Beep_Red", "DLC_HEIST_HACKING_SNAKE_SOUNDS");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "ATM_WINDOW", "HUD_FRONTEND_DEFAULT_SOUNDSET");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "THERMAL_VISION_GOGGLES_ON_MASTER", 0);
                var reader = new WaveFileReader(path);
                var output = new DirectSoundOut();
                var channel = new WaveChannel32(reader) { Volume = 0.5f };
                output.Init(channel);
                // Play returns at once while DirectSoundOut keeps playing the file at half volume.
                output.Play();
            }
        }
    }
}
