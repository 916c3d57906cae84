/*
 * Runs one car-repossession job from start to finish. It announces the job, picks a random spawn
 * entry and a random target car, and spawns that car far from the player with an AI driver who
 * wanders the roads, marking it on the map. The method then blocks in loops of short waits: first
 * until the player sits in the car with no wanted level, then until the player reaches the
 * dealership point. Dying or the car becoming undriveable fails the job early. The shared fields
 * black and black2 keep the two loops running, and every branch that ends the job clears black and
 * resets Globals.progress to 0. A delivery plays one of four cutscenes and then adds the last
 * quote to the player's money.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using GTA;
using GTA.Math;
using GTA.Native;
using NativeUI;


namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Does not return until the job is passed or failed, so whoever calls it is occupied for
        /// the whole job. Every Wait call pauses this script and lets the game advance, so the
        /// timing below is measured in real milliseconds rather than loop passes.
        /// </summary>
        public void Repo()
        {
            // The one-second pauses space out the sound, the shard and the music. The start music
            // event is prepared a second before it is triggered, so the trigger follows a
            // completed prepare call.
            Wait(1000);
            GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
            BigMessageThread.MessageInstance.ShowSimpleShard("Repo", "Repossess the car for Simeon.", 5000);
            Wait(1000);
            GTA.Native.Function.Call(Hash.PREPARE_MUSIC_EVENT, "FRA1_MISSION_START");
            Wait(1000);
            GTA.Native.Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FRA1_MISSION_START");
            // Random.Next has an exclusive upper bound, so Next(1, 22) returns 1 to 21 and exactly
            // one of the 21 blocks below runs. For example, 12 stores the position (506.3003,
            // -2983, 6.0445) with heading 267.2361.
            Random random = new Random();
            int spawnnumber = random.Next(1, 22);
            if (spawnnumber == 1)
            {
                // Each block writes all four Globals values together, so a position is never mixed
                // with another entry's heading.
                Globals.xpos = 1046.9235f;
                Globals.ypos = -2948.19f;
                Globals.zpos = 5.9008f;
                Globals.heading = 87.711f;
            }
            if (spawnnumber == 2)
            {
                Globals.xpos = 279.8751f;
                Globals.ypos = -3080.424f;
                Globals.zpos = 5.7729f;
                Globals.heading = 313.3518f;
            }
            if (spawnnumber == 3)
            {
                Globals.xpos = 2595.6467f;
                Globals.ypos = -458.9767f;
                Globals.zpos = 85.9379f;
                Globals.heading = 185.4398f;
            }
            if (spawnnumber == 4)
            {
                Globals.xpos = 1592.8485f;
                Globals.ypos = 1281.5015f;
                Globals.zpos = 89.97003f;
                Globals.heading = 208.9571f;
            }
            if (spawnnumber == 5)
            {
                Globals.xpos = -2522.891f;
                Globals.ypos = 3650.927f;
                Globals.zpos = 12.9333f;
                Globals.heading = 320.3764f;
            }
            if (spawnnumber == 6)
            {
                Globals.xpos = 1705.4701f;
                Globals.ypos = 3252.2043f;
                Globals.zpos = 41.0072f;
                Globals.heading = 282.2198f;
            }
            if (spawnnumber == 7)
            {
                Globals.xpos = 724.3615f;
                Globals.ypos = 2672.7573f;
                Globals.zpos = 41.5434f;
                Globals.heading = 283.7949f;
            }
            if (spawnnumber == 8)
            {
                Globals.xpos = -2296.691f;
                Globals.ypos = 488.7148f;
                Globals.zpos = 174.1027f;
                Globals.heading = 345.9786f;
            }
            if (spawnnumber == 9)
            {
                Globals.xpos = -1498.388f;
                Globals.ypos = 4958.6333f;
                Globals.zpos = 63.8576f;
                Globals.heading = 356.0392f;
            }
            if (spawnnumber == 10)
            {
                Globals.xpos = -348.2121f;
                Globals.ypos = 6158.4575f;
                Globals.zpos = 31.4903f;
                Globals.heading = 46.1728f;
            }
            if (spawnnumber == 11)
            {
                Globals.xpos = -2097.519f;
                Globals.ypos = -351.5762f;
                Globals.zpos = 12.7641f;
                Globals.heading = 188.5751f;
            }
            if (spawnnumber == 12)
            {
                Globals.xpos = 506.3003f;
                Globals.ypos = -2983f;
                Globals.zpos = 6.0445f;
                Globals.heading = 267.2361f;
            }
            if (spawnnumber == 13)
            {
                Globals.xpos = -1198.284f;
                Globals.ypos = -2042.786f;
                Globals.zpos = 13.9248f;
                Globals.heading = 332.4871f;
            }
            if (spawnnumber == 14)
            {
                Globals.xpos = -987.1359f;
                Globals.ypos = -2087.561f;
                Globals.zpos = 10.7236f;
                Globals.heading = 132.744f;
            }
            if (spawnnumber == 15)
            {
                Globals.xpos = 584.9401f;
                Globals.ypos = -2235.764f;
                Globals.zpos = 5.9867f;
                Globals.heading = 355.5132f;
            }
            if (spawnnumber == 16)
            {
                Globals.xpos = -1484.3365f;
                Globals.ypos = 2696.9412f;
                Globals.zpos = 17.6436f;
                Globals.heading = 225.7466f;
            }
            if (spawnnumber == 17)
            {
                Globals.xpos = -786.8795f;
                Globals.ypos = -1286.716f;
                Globals.zpos = 5.0004f;
                Globals.heading = 251.8915f;
            }
            if (spawnnumber == 18)
            {
                Globals.xpos = 649.5881f;
                Globals.ypos = 614.3582f;
                Globals.zpos = 128.9111f;
                Globals.heading = 335.5367f;
            }
            if (spawnnumber == 19)
            {
                Globals.xpos = -394.7628f;
                Globals.ypos = 1180.2505f;
                Globals.zpos = 325.4862f;
                Globals.heading = 71.3593f;
            }
            if (spawnnumber == 20)
            {
                Globals.xpos = 1375.8246f;
                Globals.ypos = -740.6755f;
                Globals.zpos = 67.132f;
                Globals.heading = 76.1656f;
            }
            if (spawnnumber == 21)
            {
                // Entry 21 is the largest value Next(1, 22) can return, so this block is
                // reachable.
                Globals.xpos = 94.5546f;
                Globals.ypos = -1932.215f;
                Globals.zpos = 20.7011f;
                Globals.heading = 46.3328f;
            }
            // A second Random picks the car. Next(1, 51) yields 1 to 50, and each value has its
            // own line below.
            Random r = new Random();
            int choice = r.Next(1, 51);
            // Each branch stores the driver model name and the car name with literal double quotes
            // inside the strings, sends the picture notification and plays the text tone. Every
            // branch uses the same driver model and differs only in the car name and message text.
            if (choice == 1) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"T20\""; SendPictureNotification("I've sent you the location of the T20 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 2) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Turismor\""; SendPictureNotification("I've sent you the location of the Turismor I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 3) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Osiris\""; SendPictureNotification("I've sent you the location of the Osiris I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 4) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Vacca\""; SendPictureNotification("I've sent you the location of the Vacca I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 5) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Emerus\""; SendPictureNotification("I've sent you the location of the Emerus I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 6) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"LE7B\""; SendPictureNotification("I've sent you the location of the LE7B I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 7) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Furia\""; SendPictureNotification("I've sent you the location of the Furia I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 8) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Cheetah\""; SendPictureNotification("I've sent you the location of the Cheetah I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 9) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Reaper\""; SendPictureNotification("I've sent you the location of the Reaper I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 10) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"XA21\""; SendPictureNotification("I've sent you the location of the XA21 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 11) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Visione\""; SendPictureNotification("I've sent you the location of the Visione I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 12) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Tyrant\""; SendPictureNotification("I've sent you the location of the Tyrant I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 13) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Ardent\""; SendPictureNotification("I've sent you the location of the Adrent I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 14) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"EntityXF\""; SendPictureNotification("I've sent you the location of the EntityXF I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 15) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Vagner\""; SendPictureNotification("I've sent you the location of the Vagner I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 16) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Adder\""; SendPictureNotification("I've sent you the location of the Adder I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 17) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Carbonizzare\""; SendPictureNotification("I've sent you the location of the Carbonizzare I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 18) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Autarch\""; SendPictureNotification("I've sent you the location of the Autarch I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 19) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Cyclone\""; SendPictureNotification("I've sent you the location of the Cyclone I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 20) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Penetrator\""; SendPictureNotification("I've sent you the location of the Penetrator I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 21) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"SultanRS\""; SendPictureNotification("I've sent you the location of the SultanRS I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 22) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Taipan\""; SendPictureNotification("I've sent you the location of the Taipan I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            // Repeats choice 4's car. Seven names appear twice in the table: Vacca, Ardent,
            // Sultan2, Sentinel3, Jester3, Kanjo and Asbo. Each of those is picked 2 times in 50
            // (4%), while each of the other 36 names gets 1 in 50 (2%).
            if (choice == 23) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Vacca\""; SendPictureNotification("I've sent you the location of the Vacca I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 24) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Ardent\""; SendPictureNotification("I've sent you the location of the Adrent I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 25) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Retinue\""; SendPictureNotification("I've sent you the location of the Retinue I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 26) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Deluxo\""; SendPictureNotification("I've sent you the location of the Deluxo I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 27) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Sultan2\""; SendPictureNotification("I've sent you the location of the Sultan2 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 28) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"ZR380\""; SendPictureNotification("I've sent you the location of the ZR380 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 29) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Sentinel3\""; SendPictureNotification("I've sent you the location of the Sentinel3 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 30) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Neon\""; SendPictureNotification("I've sent you the location of the Neon I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 31) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Jester3\""; SendPictureNotification("I've sent you the location of the Jester3 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 32) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Italigto\""; SendPictureNotification("I've sent you the location of the Italigto I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 33) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"GB200\""; SendPictureNotification("I've sent you the location of the GB200 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 34) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Elegy\""; SendPictureNotification("I've sent you the location of the Elegy I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 35) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Comet5\""; SendPictureNotification("I've sent you the location of the Comet5 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 36) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Buccaneer2\""; SendPictureNotification("I've sent you the location of the Buccaneer2 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 37) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Faction2\""; SendPictureNotification("I've sent you the location of the Faction2 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 38) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Moonbeam2\""; SendPictureNotification("I've sent you the location of the Moonbeam2 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 39) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Kanjo\""; SendPictureNotification("I've sent you the location of the Kanjo I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 40) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Asbo\""; SendPictureNotification("I've sent you the location of the Asbo I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 41) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Savestra\""; SendPictureNotification("I've sent you the location of the Savestra I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            // A second entry for Sultan2, after choice 27. Editing one of a duplicated pair
            // changes that car's odds, not just its text.
            if (choice == 42) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Sultan2\""; SendPictureNotification("I've sent you the location of the Sultan2 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 43) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Sentinel3\""; SendPictureNotification("I've sent you the location of the Sentinel3 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 44) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Ninef2\""; SendPictureNotification("I've sent you the location of the Ninef2 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 45) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Jester3\""; SendPictureNotification("I've sent you the location of the Jester3 I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 46) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"FlashGT\""; SendPictureNotification("I've sent you the location of the FlashGT I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 47) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Faction\""; SendPictureNotification("I've sent you the location of the Faction I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 48) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Asbo\""; SendPictureNotification("I've sent you the location of the Asbo I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 49) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Kanjo\""; SendPictureNotification("I've sent you the location of the Kanjo I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            if (choice == 50) { pedchoice = "\"s_m_m_autoshop_02\""; cargochoice = "\"Weevil\""; SendPictureNotification("I've sent you the location of the Weevil I need repossessed.", "CHAR_SIMEON", 0, 1, "Simeon", ""); GTA.Native.Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default"); }
            // The model is built from cargochoice exactly as stored, quotes included. Request(10)
            // waits at most 10 ms for it to load before the vehicle is created.
            var vehicleCaptured = new Model(cargochoice);
            vehicleCaptured.Request(10);
            // Around(1550f) picks a point 1550 units from the player in a random direction.
            // PlaceOnNextStreet then moves the car onto a nearby road, so the target starts far
            // away and the route line is needed to find it.
            var stealveh = World.CreateVehicle(vehicleCaptured, Game.Player.Character.Position.Around(1550f));
            stealveh.PlaceOnNextStreet();
            // Polls every 100 ms until the car exists, because the blip and the driver both depend
            // on it. The driver is created at the car's position.
            while (!stealveh.Exists()) { Wait(100); }
            // The blip is attached to the car entity, so it follows the car while the driver
            // wanders. ShowRoute draws the route line to it, and colour 51 is cast straight from
            // the number and reused for the dealership blip.
            Blip repoCarBlip = stealveh.AddBlip();
            repoCarBlip.Sprite = BlipSprite.SportsCar;
            repoCarBlip.Color = (BlipColor)51;
            repoCarBlip.ShowRoute = true;
            repoCarBlip.Scale = 0.7f;
            // The driver is spawned from the pedchoice name set above. The loop after it polls
            // every 500 ms until the ped exists, because it is put into the car next.
            var driverStealCar = World.CreatePed(pedchoice, stealveh.Position);
            while (!driverStealCar.Exists()) { Wait(500); }
            driverStealCar.Heading = 312.3239f;
            // A health of 150 is set before the ped is seated, so it keeps this value while it
            // drives.
            driverStealCar.Health = 150;
            driverStealCar.SetIntoVehicle(stealveh, VehicleSeat.Driver);
            // The driver ability is set to 100 before the wander task is given, so it applies
            // while the car drives off.
            Function.Call(GTA.Native.Hash.SET_DRIVER_ABILITY, driverStealCar, 100f);
            // The driver wanders at speed 50 with driving-style flags 447, so the player has to
            // catch a moving car rather than a parked one.
            Function.Call(Hash.TASK_VEHICLE_DRIVE_WANDER, driverStealCar, stealveh, 50f, 447);
            // black keeps the first-phase loop alive. Each branch that clears it either returns at
            // once or, on delivery, also clears black2 so both loops end.
            black = true;
            Wait(1000);
            // Each pass waits 5 ms and runs its checks in a fixed order: prompt, car driveable,
            // player dead, wanted level, then whether the player is in the car. Because the car
            // check comes first, a pass where the car is wrecked and the player dies shows the JOB
            // FAILED shard.
            while (black == true)
            {
                // TickWhile is called on every pass of each waiting loop in this method, including
                // the nested ones, so it keeps being called while the job blocks.
                TickWhile();
                Wait(5);
                // The stored car name carries literal quote characters, so they are stripped
                // before display. For example, "\"T20\"" is shown as T20. The prompt only appears
                // while the player is outside the car and not wanted.
                if (!Game.Player.Character.IsInVehicle(stealveh) && Game.Player.WantedLevel < 1) { UI.ShowSubtitle("Steal the ~b~" + cargochoice.Replace("\"", string.Empty) + ".", 5000); }
                // IS_VEHICLE_DRIVEABLE turns false once the car can no longer be driven. This
                // fails the job whether the player or the wandering driver caused the damage.
                if (!Function.Call<bool>(Hash.IS_VEHICLE_DRIVEABLE, stealveh))
                {
                    // Stops the job music: the stop track is prepared, given half a second, then
                    // triggered. Both events are then cancelled so neither stays pending after the
                    // job ends.
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "FRA1_STOP_TRACK");
                    Wait(500);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FRA1_STOP_TRACK");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_MISSION_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_STOP_TRACK");
                    // Each entity is checked with Exists before removal, since the car or driver
                    // may already be gone from the world.
                    if (repoCarBlip.Exists()) { repoCarBlip.Remove(); }
                    if (stealveh.Exists()) { stealveh.Delete(); }
                    if (driverStealCar.Exists()) { driverStealCar.Delete(); }
                    // The fail sound and the red JOB FAILED shard are only shown in the
                    // undriveable-car branches, not in the death branches.
                    Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "ScreenFlash", "MissionFailedSounds", 1);
                    BigMessageThread.MessageInstance.ShowColoredShard("JOB FAILED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_RED, 5000);
                    // Clearing black here matters for anything else reading the flag, since the
                    // return below already leaves the loop. Progress goes back to 0 so the job
                    // state starts fresh.
                    black = false;
                    Globals.progress = 0;
                    // The two-second pause lets the shard play before the closing award sound and
                    // notification.
                    Wait(2000);
                    GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                    GTA.UI.Notify("~b~Job: ~w~Job failed. The car was destroyed.", false);
                    return;
                }
                // Death ends the job too. This branch removes the same entities and resets the
                // same state but shows no shard, only the closing notification.
                if (Game.Player.Character.IsDead)
                {
                    Function.Call(Hash.PREPARE_MUSIC_EVENT, "FRA1_STOP_TRACK");
                    Wait(500);
                    Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FRA1_STOP_TRACK");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_MISSION_START");
                    Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_STOP_TRACK");
                    if (repoCarBlip.Exists()) { repoCarBlip.Remove(); }
                    if (stealveh.Exists()) { stealveh.Delete(); }
                    if (driverStealCar.Exists()) { driverStealCar.Delete(); }
                    black = false;
                    Globals.progress = 0;
                    Wait(2000);
                    GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                    GTA.UI.Notify("~b~Job: ~w~Job failed. The car was destroyed.", false);
                    return;
                }
                // While wanted, the first phase only shows this prompt. The next check needs the
                // wanted level at 0, so entering the car during a chase does not move the job on
                // until the police are lost.
                if (Game.Player.WantedLevel >= 1) { UI.ShowSubtitle("Lose the Cops.", 5000); }
                // The whole second phase runs inside this block. When delivery clears black and
                // black2, control falls out of both loops and the method ends.
                if (Game.Player.Character.IsInVehicle(stealveh) && Game.Player.WantedLevel < 1)
                {
                    SendPictureNotification("Great work my boy, now bring it back to my dealership and try not to ruin it.", "CHAR_SIMEON", 0, 1, "Simeon", "");
                    GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                    // cblip is a shared field rather than a local. It is rebuilt further down
                    // whenever it no longer exists.
                    cblip = World.CreateBlip(new Vector3(-27f, -1083f, 26f));
                    cblip.Color = (BlipColor)51;
                    cblip.Name = "Simeon's Dealership";
                    cblip.ShowRoute = true;
                    // black2 keeps the delivery loop alive. It is cleared only in the delivery
                    // branch, while the failure branches leave the method with return.
                    black2 = true;
                    // The quote is fetched before the bar is built, so the first VALUE bar already
                    // shows a number. The old bar is removed before the new one is added, so the
                    // pool holds one VALUE bar rather than one per update.
                    GetQuote();
                    myPool.Remove(myTextBar);
                    myTextBar = new TextTimerBar("VALUE:", "~g~$" + quote.ToString());
                    myPool.Add(myTextBar);
                    // Each pass restores the blip, draws and rebuilds the value bar, handles a
                    // wanted level in a nested loop, checks for failure, then tests for delivery
                    // and draws the marker.
                    while (black2 == true)
                    {
                        // The wanted loop below removes the dealership blip on each of its passes.
                        // This line puts it back, with the same colour, name and route, on the
                        // first pass after the wanted level drops to 0.
                        if (!cblip.Exists()) { cblip = World.CreateBlip(new Vector3(-27f, -1083f, 26f)); cblip.Color = (BlipColor)51; cblip.Name = "Simeon's Dealership"; cblip.ShowRoute = true; }
                        // The value bar is drawn only when the player is more than 20 units from
                        // the point (-211, -1324, 30). The same test gates the delivery subtitle
                        // further down.
                        if (Game.Player.Character.Position.DistanceTo(new Vector3(-211, -1324, 30)) > 20f)
                        {
                            myPool.Draw();
                        }
                        // GetQuote runs on every pass, and the bar is rebuilt from the result. For
                        // example, if quote holds 48000 after the call, this pass's bar reads
                        // ~g~$48000.
                        GetQuote();
                        myPool.Remove(myTextBar);
                        myTextBar = new TextTimerBar("VALUE:", "~g~$" + quote.ToString());
                        myPool.Add(myTextBar);
                        TickWhile();
                        // While the player is wanted, control stays in this nested loop. The bar
                        // keeps updating, the dealership blip is hidden, and only death or an
                        // undriveable car can end the job. Reaching the dealership does not count
                        // until the loop exits, because droplocation is computed only after it.
                        while (Game.Player.WantedLevel > 0)
                        {
                            if (Game.Player.Character.Position.DistanceTo(new Vector3(-211, -1324, 30)) > 20f)
                            {
                                myPool.Draw();
                            }
                            GetQuote();
                            myPool.Remove(myTextBar);
                            myTextBar = new TextTimerBar("VALUE:", "~g~$" + quote.ToString());
                            myPool.Add(myTextBar);
                            TickWhile();
                            // The blip is removed on every wanted pass, so there is no route to
                            // the dealership until the police are lost.
                            if (cblip.Exists()) { cblip.Remove(); }
                            Wait(5);
                            GTA.UI.ShowSubtitle("Lose the Cops.", 5000);
                            // The same death handling as the first phase, plus removal of the
                            // dealership blip, since it may exist on the first wanted pass.
                            if (Game.Player.Character.IsDead)
                            {
                                Function.Call(Hash.PREPARE_MUSIC_EVENT, "FRA1_STOP_TRACK");
                                Wait(500);
                                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FRA1_STOP_TRACK");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_MISSION_START");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_STOP_TRACK");
                                if (cblip.Exists()) { cblip.Remove(); }
                                if (repoCarBlip.Exists()) { repoCarBlip.Remove(); }
                                if (stealveh.Exists()) { stealveh.Delete(); }
                                if (driverStealCar.Exists()) { driverStealCar.Delete(); }
                                black = false;
                                Globals.progress = 0;
                                Wait(2000);
                                GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                GTA.UI.Notify("~b~Job: ~w~Job failed. The car was destroyed.", false);
                                return;
                            }
                            // The same undriveable-car failure as the first phase, with the fail
                            // shard, plus dealership blip removal.
                            if (!Function.Call<bool>(Hash.IS_VEHICLE_DRIVEABLE, stealveh))
                            {
                                Function.Call(Hash.PREPARE_MUSIC_EVENT, "FRA1_STOP_TRACK");
                                Wait(500);
                                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FRA1_STOP_TRACK");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_MISSION_START");
                                Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_STOP_TRACK");
                                if (cblip.Exists()) { cblip.Remove(); }
                                if (repoCarBlip.Exists()) { repoCarBlip.Remove(); }
                                if (stealveh.Exists()) { stealveh.Delete(); }
                                if (driverStealCar.Exists()) { driverStealCar.Delete(); }
                                Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "ScreenFlash", "MissionFailedSounds", 1);
                                BigMessageThread.MessageInstance.ShowColoredShard("JOB FAILED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_RED, 5000);
                                black = false;
                                Globals.progress = 0;
                                Wait(2000);
                                GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                                GTA.UI.Notify("~b~Job: ~w~Job failed. The car was destroyed.", false);
                                return;
                            }

                        }
                        // Checked again after the wanted loop, because a pass with no wanted level
                        // skips the nested checks entirely.
                        if (Game.Player.Character.IsDead)
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FRA1_STOP_TRACK");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FRA1_STOP_TRACK");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_MISSION_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_STOP_TRACK");
                            if (cblip.Exists()) { cblip.Remove(); }
                            if (repoCarBlip.Exists()) { repoCarBlip.Remove(); }
                            if (stealveh.Exists()) { stealveh.Delete(); }
                            if (driverStealCar.Exists()) { driverStealCar.Delete(); }
                            black = false;
                            Globals.progress = 0;
                            Wait(2000);
                            GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            GTA.UI.Notify("~b~Job: ~w~Job failed. The car was destroyed.", false);
                            return;
                        }
                        // Failure checks run before the delivery test, so a car wrecked on arrival
                        // fails the job instead of paying out.
                        if (!Function.Call<bool>(Hash.IS_VEHICLE_DRIVEABLE, stealveh))
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FRA1_STOP_TRACK");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FRA1_STOP_TRACK");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_MISSION_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_STOP_TRACK");
                            if (cblip.Exists()) { cblip.Remove(); }
                            if (repoCarBlip.Exists()) { repoCarBlip.Remove(); }
                            if (stealveh.Exists()) { stealveh.Delete(); }
                            if (driverStealCar.Exists()) { driverStealCar.Delete(); }
                            Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "ScreenFlash", "MissionFailedSounds", 1);
                            BigMessageThread.MessageInstance.ShowColoredShard("JOB FAILED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_RED, 5000);
                            black = false;
                            Globals.progress = 0;
                            Wait(2000);
                            GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            GTA.UI.Notify("~b~Job: ~w~Job failed. The car was destroyed.", false);
                            return;
                        }
                        Wait(5);
                        // droplocation needs the player within 3 units of (-27, -1083, 26).
                        // DistanceTo is measured in 3D, so height counts as well, and only the
                        // player's own position is measured.
                        droplocation = Game.Player.Character.Position.DistanceTo(new Vector3(-27f, -1083f, 26f)) < 3f;
                        if (Game.Player.Character.Position.DistanceTo(new Vector3(-211, -1324, 30)) > 20f)
                        {
                            UI.ShowSubtitle("Deliver the ~b~" + cargochoice.Replace("\"", string.Empty) + " ~w~to ~y~Simeon's Dealership.", 5000);
                        }
                        // Within 20 units of the dealership point, an orange cylinder marker is
                        // drawn on that pass. The marker is redrawn every pass, so it disappears
                        // as soon as the player leaves the 20-unit range.
                        if (Game.Player.Character.Position.DistanceTo(new Vector3(-27f, -1083f, 26f)) < 20f)
                        {
                            // The marker's height comes from the ground under the player rather
                            // than from the fixed Z of 26. For example, a player at Z 27.5 who is
                            // 1.0 above ground gets a marker at Z 26.5.
                            Vector3 groundPos = Game.Player.Character.Position;
                            groundPos.Z = Game.Player.Character.Position.Z - Game.Player.Character.HeightAboveGround;
                            World.DrawMarker(GTA.MarkerType.VerticalCylinder,
                            new Vector3(-27f, -1083f, groundPos.Z), new Vector3(0, 0, 0),
                            new Vector3(0, 0, 0), new Vector3(0.5f, 0.5f, 0.5f), Color.Orange, false, true, 2, false, "", "", false);
                        }
                        // Delivery. The music stops the same way as on failure, then the fade,
                        // cleanup, cutscene and payout follow in order.
                        if (droplocation)
                        {
                            Function.Call(Hash.PREPARE_MUSIC_EVENT, "FRA1_STOP_TRACK");
                            Wait(500);
                            Function.Call(Hash.TRIGGER_MUSIC_EVENT, "FRA1_STOP_TRACK");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_MISSION_START");
                            Function.Call(Hash.CANCEL_MUSIC_EVENT, "FRA1_STOP_TRACK");
                            // The quote is fetched once more here, and this final value is the one
                            // printed and paid at the end.
                            GetQuote();
                            // Clearing both flags ends the inner loop at the bottom of this pass
                            // and then the outer loop, so the method returns after the payout.
                            Globals.progress = 0;
                            black = false;
                            black2 = false;
                            // Setting Speed to 0 halts the player's current vehicle before the
                            // fade. On foot, CurrentVehicle is null and this step is skipped.
                            if (Game.Player.Character.CurrentVehicle != null) { Game.Player.Character.CurrentVehicle.Speed = 0; }
                            Wait(50);
                            // The fade-out is followed by a full one-second wait, so the entity
                            // removals happen after the screen has turned black.
                            Game.FadeScreenOut(1000);
                            Wait(1000);
                            if (repoCarBlip.Exists()) { repoCarBlip.Remove(); }
                            if (stealveh.Exists()) { stealveh.Delete(); }
                            if (driverStealCar.Exists()) { driverStealCar.Delete(); }
                            if (cblip.Exists()) { cblip.Remove(); }
                            Wait(1000);
                            // The player's model and the extra ped model, given by hash, are each
                            // requested with a 10-second timeout. They are then polled every 50 ms
                            // until loaded, because the helper peds are created from the hash and
                            // all cutscene registrations use the player's model.
                            Model playerModel = Game.Player.Character.Model;
                            playerModel.Request(10000);
                            Model extraModel = -1404353274;
                            extraModel.Request(10000);
                            while (playerModel.IsLoaded != true) { Script.Wait(50); }
                            while (extraModel.IsLoaded != true) { Script.Wait(50); }
                            // saveOutfit is called on the player before the cutscene starts, and
                            // setOutit after START_CUTSCENE. Keep that order when moving these
                            // calls.
                            saveOutfit(Game.Player.Character);
                            // Three helper peds are created at the player's position and set to
                            // alpha 0, which makes them invisible while they fill cutscene slots.
                            cutscene1 = World.CreatePed(-1404353274, Game.Player.Character.Position);
                            cutscene2 = World.CreatePed(-1404353274, Game.Player.Character.Position);
                            cutscene3 = World.CreatePed(-1404353274, Game.Player.Character.Position);
                            Function.Call(Hash.SET_ENTITY_ALPHA, cutscene1, 0, false);
                            Function.Call(Hash.SET_ENTITY_ALPHA, cutscene2, 0, false);
                            Function.Call(Hash.SET_ENTITY_ALPHA, cutscene3, 0, false);
                            Random rand = new Random();
                            // Next(1, 5) yields 1 to 4, so exactly one of the four cutscene names
                            // is requested. For example, 3 requests mp_int_mcs_12_a3_4.
                            int choice2 = rand.Next(1, 5);
                            if (choice2 == 1) { Function.Call(Hash.REQUEST_CUTSCENE, "mp_intro_mcs_12_a3"); }
                            if (choice2 == 2) { Function.Call(Hash.REQUEST_CUTSCENE, "mp_intro_mcs_12_a1"); }
                            if (choice2 == 3) { Function.Call(Hash.REQUEST_CUTSCENE, "mp_int_mcs_12_a3_4"); }
                            if (choice2 == 4) { Function.Call(Hash.REQUEST_CUTSCENE, "mp_int_mcs_12_a3_3"); }
                            // The requested cutscene is given a fixed 1.5 seconds to load before
                            // any entity is registered to it.
                            Wait(1500);
                            // Each helper ped is bound to one of the handles MP_2, MP_3 and MP_4,
                            // and the player to MP_1. All four use the player's model and flag 64,
                            // so these entities fill the scene's slots.
                            Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene1, "MP_2", 0, Game.Player.Character.Model, 64);
                            Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene2, "MP_3", 0, Game.Player.Character.Model, 64);
                            Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene3, "MP_4", 0, Game.Player.Character.Model, 64);
                            Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, Game.Player.Character, "MP_1", 0, Game.Player.Character.Model, 64);
                            Wait(250);
                            // The cutscene starts with flag 8, and the same value is passed to
                            // IS_CUTSCENE_PLAYING below.
                            Function.Call(Hash.START_CUTSCENE, 8);
                            Wait(100);
                            setOutit(Game.Player.Character);
                            setOutit(Game.Player.Character);
                            // The fade-in comes after the cutscene has started, so the switch from
                            // gameplay is hidden behind the black screen.
                            Game.FadeScreenIn(1000);
                            // Blocks in 50 ms steps until the cutscene finishes, and only then
                            // removes the helper peds. Deleting them earlier would empty their
                            // slots mid-scene.
                            while (Function.Call<bool>(Hash.IS_CUTSCENE_PLAYING, 8)) { Script.Wait(50); }
                            cutscene1.Delete();
                            cutscene2.Delete();
                            cutscene3.Delete();
                            Wait(1000);
                            // The pass sound and the yellow JOB PASSED shard come one second after
                            // the cutscene. The payout notice follows three seconds later.
                            GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                            BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                            Wait(3000);
                            GTA.Native.Function.Call(GTA.Native.Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
                            // The notice and the money change both use the quote fetched at
                            // delivery. For example, a quote of 25000 prints ~g~$25000 and raises
                            // Game.Player.Money by 25000.
                            GTA.UI.Notify("~w~Simeon deposited ~g~$" + quote.ToString() + " ~w~in to your account.", false);
                            Game.Player.Money += quote;
                        }
                    }
                }
            }
        }
    }
}
