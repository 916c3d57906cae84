/*
 * Captures and applies the player character's clothing through game natives, and holds a small
 * position record and a bag of static shared values. SaveClothes reads drawable, texture and
 * palette values for slots 0 to 12 into per-slot fields. TrevorOutfit and MichaelOutfit reset the
 * character to default clothes and then override a few slots. InfilSuit swaps the player model,
 * dresses it and, depending on the heisttype field, hands out a weapon loadout with attachments.
 * GiveScuba and RemoveScuba set and clear an item on the character by model. InfilSuit blocks with
 * Script.Wait, so it has to run on this script's own execution.
 */
using System.Drawing;
using System.Windows.Forms;
using GTA;
using GTA.Math;
using GTA.Native;
using NativeUI;
using Font = GTA.Font;
using static Gestures.Gestures.PosInfo;


namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Captures 39 values, one read per slot and kind for slots 0 through 12. Every call
        /// overwrites the whole snapshot, and nothing in this file reads it back onto the
        /// character.
        /// </summary>
        private void SaveClothes()
        {
            // Read again on every call so the snapshot follows the current character, and cached
            // so all 39 reads below query the same ped.
            pedHandle = Game.Player.Character.Handle;

            //Saving Drawable info
            this.outfitdraw0 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 0);
            this.outfitdraw1 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 1);
            this.outfitdraw2 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 2);
            this.outfitdraw3 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 3);
            this.outfitdraw4 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 4);
            this.outfitdraw5 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 5);
            this.outfitdraw6 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 6);
            this.outfitdraw7 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 7);
            this.outfitdraw8 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 8);
            this.outfitdraw9 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 9);
            this.outfitdraw10 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 10);
            this.outfitdraw11 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 11);
            this.outfitdraw12 = Function.Call<int>((Hash)0x67F3780DD425D4FC, this.pedHandle, 12);

            //Saving Textures info
            this.outfittext0 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 0);
            // Texture reads use the same slot numbers as the drawable reads, so outfittextN pairs
            // with outfitdrawN for the same slot.
            this.outfittext1 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 1);
            this.outfittext2 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 2);
            this.outfittext3 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 3);
            this.outfittext4 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 4);
            this.outfittext5 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 5);
            this.outfittext6 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 6);
            this.outfittext7 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 7);
            this.outfittext8 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 8);
            this.outfittext9 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 9);
            this.outfittext10 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 10);
            this.outfittext11 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 11);
            this.outfittext12 = Function.Call<int>((Hash)0x04A355E041E004E6, this.pedHandle, 12);

            //Saving Palette info
            this.outfitpal0 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 0);
            // Palette reads complete the set, giving one drawable, texture and palette value for
            // each slot from 0 to 12.
            this.outfitpal1 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 1);
            this.outfitpal2 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 2);
            this.outfitpal3 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 3);
            this.outfitpal4 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 4);
            this.outfitpal5 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 5);
            this.outfitpal6 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 6);
            this.outfitpal7 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 7);
            this.outfitpal8 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 8);
            this.outfitpal9 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 9);
            this.outfitpal10 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 10);
            this.outfitpal11 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 11);
            this.outfitpal12 = Function.Call<int>((Hash)0xE3DD5F2A84B42281, this.pedHandle, 12);
        }

        /// <summary>
        /// Builds a fixed look on top of the default clothes. Slots 3, 4, 5 and 6 are set to 8, 8,
        /// 1 and 15, each with trailing arguments 0, 0. A second native then sets index 0 to 6.
        /// </summary>
        private void TrevorOutfit()
        {
            // Defaults must come first, because calling this after the overrides below would reset
            // the slots they set.
            Game.Player.Character.SetDefaultClothes();
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 3, 8, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 4, 8, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 5, 1, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 6, 15, 0, 0);
            Function.Call((Hash)0x93376B65A266EB5F, Game.Player.Character, 0, 6, 0, 0);
        }

        /// <summary>
        /// Same shape as TrevorOutfit, but with values 11, 10, 1 and 17 for slots 3 to 6 and 5 for
        /// index 0.
        /// </summary>
        private void MichaelOutfit()
        {
            Game.Player.Character.SetDefaultClothes();
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 3, 11, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 4, 10, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 5, 1, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 6, 17, 0, 0);
            Function.Call((Hash)0x93376B65A266EB5F, Game.Player.Character, 0, 5, 0, 0);
        }

        /// <summary>
        /// Swaps the player model, applies six fixed slot values and then, for three heisttype
        /// strings, gives weapons and attachments. It blocks while the model loads and again for a
        /// fixed pause.
        /// </summary>
        private void InfilSuit()
        {
            // The model is requested, then polled every 50 ms. The loop has no limit, so this
            // script stays here until IsLoaded turns true.
            Model model = new Model(1885233650);
            model.Request();
            while (!model.IsLoaded)
                Script.Wait(50);
            // The same number is passed as the model argument here, so this line and the Model
            // constructor must change together.
            Function.Call((Hash)0x00A1CADD00108836, new InputArgument[2] { new InputArgument(Game.Player), (InputArgument)1885233650 });
            // Fixed 1500 ms pause before the component calls. Those calls read
            // Game.Player.Character afresh, so they act on the character present after the swap.
            Script.Wait(1500);
            // Six slots are set: slots 1, 3, 4, 6, 8 and 11 get 132, 17, 31, 24, 15 and 53.
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 1, 132, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 3, 17, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 4, 31, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 6, 24, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 8, 15, 0, 0);
            Function.Call((Hash)0x262B14F48D29DE80, Game.Player.Character, 11, 53, 0, 0);

            // Each heisttype value is tested with its own if, and string equality lets at most one
            // match. Any other value, including null, leaves the suit on with no weapons added.
            if (heisttype == "emp")
            {
                // Unarmed is given last, with equipNow set to true, so the character ends with
                // nothing in hand. The four earlier gives pass false.
                Game.Player.Character.Weapons.Give(WeaponHash.CarbineRifleMk2, 2000, false, true);
                Game.Player.Character.Weapons.Give(WeaponHash.PumpShotgunMk2, 1500, false, true);
                Game.Player.Character.Weapons.Give(WeaponHash.SNSPistolMk2, 250, false, true);
                Game.Player.Character.Weapons.Give(WeaponHash.StickyBomb, 5, false, true);
                Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 1, true, true);
                // Attachments go onto weapons given just above. This branch adds five to
                // 4208062921, three to 1432025498 and three to the SNS Pistol Mk2.
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 2076495324);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 2205435306);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 3328927042);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 2335983627);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 792221348);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, 1432025498, 2076495324);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, 1432025498, 2890063729);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, 1432025498, 3820854852);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)WeaponHash.SNSPistolMk2, 1246324211);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)WeaponHash.SNSPistolMk2, 1709866683);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)WeaponHash.SNSPistolMk2, 3891161322);
            }
            // Same weapons as the emp branch. The only difference is that component 2205435306 is
            // not added, which leaves four attachments on 4208062921.
            if (heisttype == "explosives")
            {
                Game.Player.Character.Weapons.Give(WeaponHash.CarbineRifleMk2, 2000, false, true);
                Game.Player.Character.Weapons.Give(WeaponHash.PumpShotgunMk2, 1500, false, true);
                Game.Player.Character.Weapons.Give(WeaponHash.SNSPistolMk2, 250, false, true);
                Game.Player.Character.Weapons.Give(WeaponHash.StickyBomb, 5, false, true);
                Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 1, true, true);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 2076495324);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 3328927042);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 2335983627);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 792221348);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, 1432025498, 2076495324);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, 1432025498, 2890063729);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, 1432025498, 3820854852);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)WeaponHash.SNSPistolMk2, 1246324211);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)WeaponHash.SNSPistolMk2, 1709866683);
                Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)WeaponHash.SNSPistolMk2, 3891161322);
            }
            // The inverted test returns early, so the code below it is the dumb branch. It gives
            // the same weapons but only eight attachments: four on 4208062921, two on 1432025498
            // (2890063729 left out) and two on the SNS Pistol Mk2 (1709866683 left out).
            if (!(heisttype == "dumb"))
                return;
            Game.Player.Character.Weapons.Give(WeaponHash.CarbineRifleMk2, 2000, false, true);
            Game.Player.Character.Weapons.Give(WeaponHash.PumpShotgunMk2, 1500, false, true);
            Game.Player.Character.Weapons.Give(WeaponHash.SNSPistolMk2, 250, false, true);
            Game.Player.Character.Weapons.Give(WeaponHash.StickyBomb, 5, false, true);
            Game.Player.Character.Weapons.Give(WeaponHash.Unarmed, 1, true, true);
            Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 2076495324);
            Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 3328927042);
            Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 2335983627);
            Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)4208062921, 792221348);
            Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, 1432025498, 2076495324);
            Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, 1432025498, 3820854852);
            Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)WeaponHash.SNSPistolMk2, 1246324211);
            Function.Call(Hash.ADD_WEAPON_COMPONENT_TO_PED, (InputArgument)Game.Player.Character.Handle, (uint)WeaponHash.SNSPistolMk2, 3891161322);
        }

        /// <summary>
        /// Sets index 1 through the same native for each protagonist model: value 1 for Michael,
        /// and 0 for Franklin and Trevor. Any other model matches no branch and gets nothing.
        /// </summary>
        private void GiveScuba()
        {
            if (Game.Player.Character.Model == (Model)PedHash.Michael)
                Function.Call((Hash)0x93376B65A266EB5F, Game.Player.Character, 1, 1, 0, 0);
            if (Game.Player.Character.Model == (Model)PedHash.Franklin)
                Function.Call((Hash)0x93376B65A266EB5F, Game.Player.Character, 1, 0, 0, 0);
            // The last model check is inverted into an early return, so the Trevor call runs only
            // for that model.
            if (!(Game.Player.Character.Model == (Model)PedHash.Trevor))
                return;
            Function.Call((Hash)0x93376B65A266EB5F, Game.Player.Character, 1, 0, 0, 0);
        }

        /// <summary>
        /// Passes only the character, with no index, unlike GiveScuba's per-index call. It runs
        /// whatever the model is.
        /// </summary>
        private void RemoveScuba() => Function.Call((Hash)0xCD8A7537A9B52F06, Game.Player.Character);

        /// <summary>
        /// Value type pairing a world position with a heading. Because it is a struct, assigning it
        /// copies both members.
        /// </summary>
        public struct PosInfo
        {
            public Vector3 Position;
            public float Heading;
            /// <summary>
            /// Packs the three floats into Position. h is stored unchanged, with no wrapping into
            /// any range.
            /// </summary>
            public PosInfo(float x, float y, float z, float h)
            {
                this.Position = new Vector3(x, y, z);
                this.Heading = h;
            }
        }

        /// <summary>
        /// Static fields shared by every Gestures instance, which live as long as the type stays
        /// loaded. All of them start at zero, and nothing in this file writes them.
        /// </summary>
        private static class Globals
        {
            public static int progress = 0;
            /// <summary>
            /// A double initialised from a float literal. Zero converts exactly, so the start value
            /// is 0.0.
            /// </summary>
            public static double rng2 = 0.0f;
            public static int xy = 0;
            public static float xpos = 0.0f;
            public static float ypos = 0.0f;
            public static float zpos = 0.0f;
            public static float heading = 0.0f;
            public static int keycard = 0;
            public static double rivalno = 0.0;
        }
    }
}
