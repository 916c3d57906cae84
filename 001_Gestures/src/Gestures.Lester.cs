/*
 * Runs an assassination job. It picks a target either standing at one of a fixed list of world
 * spots or driving a spawned vehicle. It then marks the target on the map and waits until the
 * target is dead and the player has moved away before paying out. Lester() does all of this in one
 * blocking call: setup first, then a loop that yields with Script.Wait and calls TickWhile on each
 * pass. The fields black and progress drive the loop, and Globals.progress is set alongside
 * progress. Ped1 holds the target, Ped2 to Ped5 hold optional guards and Van4 holds the vehicle;
 * the final cleanup deletes whichever of these still exist, resets the flags and adds 5000 to the
 * player's money.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;

using GTA;
using GTA.Math;
using GTA.Native;

using NativeUI;


namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Ped1 is the target, and Ped2 to Ped5 are guards created only when the on-foot guard roll
        /// succeeds. As fields they keep their values after a call returns. The cleanup stage reads
        /// all five, checking each for null and Exists before removing a blip or deleting the ped.
        /// </summary>
        Ped Ped1, Ped2, Ped3, Ped4, Ped5;
        /// <summary>
        /// Blocks the calling script until the job ends. It returns after the payout, or it falls
        /// through without looping when the on-foot branch creates no target.
        /// </summary>
        public void Lester()
        {
            // Setting black and both progress values first means the loop below starts in stage 1.
            // The only exception is when the on-foot branch clears black after creating nothing.
            black = true;
            progress = 1;
            Globals.progress = 1;

            // One Random instance serves every roll in this call: placement, spawn spot and guard
            // roll.
            Random random = new Random();
            // Random.Next excludes its upper bound, so this yields 1 or 2. A value of 1 takes the
            // fixed-location on-foot branch and 2 takes the vehicle branch.
            int targetPlacement = random.Next(1, 3);
            
            if (targetPlacement == 1)
            {
                // Yields 1 to 102 because the upper bound is excluded. Each value is compared
                // against the blocks below and at most one matches, so Ped1 is assigned once. For
                // example, 27 creates model 1221043248 at (483.415, -2213.029, 5.918272) with
                // heading 0.6347886.
                int spawnSpot = random.Next(1, 103);
                if (spawnSpot == 1)
                {
                    // Each block passes a ped model hash, a world position and a heading to
                    // World.CreatePed; the hash values go through unchanged.
                    Ped1 = World.CreatePed(-685776591, new Vector3(-1191.40f, 104.8116f, 58.64133f), -112.8949f);
                }
                if (spawnSpot == 2)
                {
                    Ped1 = World.CreatePed(-76805225, new Vector3(-1023.899f, 158.8510f, 58.53321f), -157.3185f);
                }
                if (spawnSpot == 3)
                {
                    Ped1 = World.CreatePed(-1812018217, new Vector3(-981.6973f, 116.5362f, 55.85344f), 113.9992f);
                }
                if (spawnSpot == 4)
                {
                    Ped1 = World.CreatePed(1182156569, new Vector3(-1237.181f, 337.0503f, 79.98697f), 5.999996f);
                }
                if (spawnSpot == 5)
                {
                    Ped1 = World.CreatePed(-1249529321, new Vector3(-1503.786f, 132.4523f, 55.65298f), -38.82668f);
                }
                if (spawnSpot == 6)
                {
                    Ped1 = World.CreatePed(-86969715, new Vector3(-1540.633f, 125.4664f, 56.78001f), 121.9991f);
                }
                if (spawnSpot == 7)
                {
                    Ped1 = World.CreatePed(-86969715, new Vector3(-1666.333f, 207.2317f, 61.20985f), -65.00143f);
                }
                if (spawnSpot == 8)
                {
                    Ped1 = World.CreatePed(-1206698129, new Vector3(-1637.488f, 17.28862f, 62.53672f), 120.9991f);
                }
                if (spawnSpot == 9)
                {
                    Ped1 = World.CreatePed(1020431539, new Vector3(-1603.015f, -34.47992f, 57.57505f), 82.12791f);
                }
                if (spawnSpot == 10)
                {
                    Ped1 = World.CreatePed(-1481174974, new Vector3(-1467.588f, -180.8676f, 48.81747f), 49.99983f);
                }
                if (spawnSpot == 11)
                {
                    Ped1 = World.CreatePed(-1425378987, new Vector3(-1487.824f, -328.7159f, 46.94178f), 43.88327f);
                }
                if (spawnSpot == 12)
                {
                    Ped1 = World.CreatePed(-1004861906, new Vector3(-1543.501f, -449.9547f, 40.52121f), 60.38864f);
                }
                if (spawnSpot == 13)
                {
                    Ped1 = World.CreatePed(1142162924, new Vector3(-1566.405f, -594.0787f, 33.97930f), -52.99981f);
                }
                if (spawnSpot == 14)
                {
                    Ped1 = World.CreatePed(-1427838341, new Vector3(-1442.358f, -685.1998f, 26.31279f), 0f);
                }
                if (spawnSpot == 15)
                {
                    Ped1 = World.CreatePed(835315305, new Vector3(-1390.928f, -849.0881f, 22.24099f), 97.99940f);
                }
                if (spawnSpot == 16)
                {
                    Ped1 = World.CreatePed(1561705728, new Vector3(-1354.671f, -1072.839f, 11.46660f), -28.99994f);
                }
                if (spawnSpot == 17)
                {
                    Ped1 = World.CreatePed(-625565461, new Vector3(-1234.456f, -1471.028f, 4.301261f), 0f);
                }
                if (spawnSpot == 18)
                {
                    Ped1 = World.CreatePed(435429221, new Vector3(-1227.686f, -1648.221f, 4.183904f), -62.99973f);
                }
                if (spawnSpot == 19)
                {
                    Ped1 = World.CreatePed(1416254276, new Vector3(-1730.039f, -1114.099f, 13.01744f), 63.99972f);
                }
                if (spawnSpot == 20)
                {
                    Ped1 = World.CreatePed(-1800524916, new Vector3(-1076.303f, -1662.459f, 4.398427f), 27.57826f);
                }
                if (spawnSpot == 21)
                {
                    Ped1 = World.CreatePed(-1709285806, new Vector3(-1006.109f, -1756.186f, 6.549799f), 0f);
                }
                if (spawnSpot == 22)
                {
                    Ped1 = World.CreatePed(1397974313, new Vector3(-1142.188f, -1980.121f, 13.16221f), -0.7741113f);
                }
                if (spawnSpot == 23)
                {
                    Ped1 = World.CreatePed(-2006710211, new Vector3(-1090.248f, -2166.271f, 13.39456f), 0f);
                }
                if (spawnSpot == 24)
                {
                    Ped1 = World.CreatePed(-106226549, new Vector3(-434.2419f, -2193.399f, 9.940798f), -87.99952f);
                }
                if (spawnSpot == 25)
                {
                    Ped1 = World.CreatePed(-1751606120, new Vector3(-159.4203f, -2243.247f, 7.811673f), -89.99949f);
                }
                if (spawnSpot == 26)
                {
                    Ped1 = World.CreatePed(1221043248, new Vector3(91.95746f, -2211.002f, 6.043094f), 0.8705179f);
                }
                if (spawnSpot == 27)
                {
                    Ped1 = World.CreatePed(1221043248, new Vector3(483.415f, -2213.029f, 5.918272f), 0.6347886f);
                }
                if (spawnSpot == 28)
                {
                    Ped1 = World.CreatePed(1221043248, new Vector3(372.5093f, -2432.498f, 6.041658f), 0f);
                }
                if (spawnSpot == 29)
                {
                    Ped1 = World.CreatePed(-1871394224, new Vector3(292.4450f, -2491.621f, 6.440259f), 35.66463f);
                }
                if (spawnSpot == 30)
                {
                    Ped1 = World.CreatePed(1547070595, new Vector3(460.8553f, -2785.527f, 6.045370f), 0f);
                }
                if (spawnSpot == 31)
                {
                    Ped1 = World.CreatePed(921328393, new Vector3(583.8665f, -2903.546f, 6.045698f), 0.01183353f);
                }
                if (spawnSpot == 32)
                {
                    Ped1 = World.CreatePed(1048844220, new Vector3(790.6912f, -2982.385f, 6.023815f), 0f);
                }
                if (spawnSpot == 33)
                {
                    Ped1 = World.CreatePed(-1739208332, new Vector3(1100.289f, -2308.637f, 30.18132f), 30.47506f);
                }
                if (spawnSpot == 34)
                {
                    Ped1 = World.CreatePed(1511543927, new Vector3(1265.677f, -2001.547f, 43.74598f), 0f);
                }
                if (spawnSpot == 35)
                {
                    Ped1 = World.CreatePed(1511543927, new Vector3(1296.100f, -1732.572f, 53.67352f), 3.278786f);
                }
                if (spawnSpot == 36)
                {
                    Ped1 = World.CreatePed(55858852, new Vector3(1297.031f, -1621.708f, 54.22496f), 2.472939f);
                }
                if (spawnSpot == 37)
                {
                    Ped1 = World.CreatePed(-466413665, new Vector3(1235.269f, -1467.322f, 34.69255f), -0.02750173f);
                }
                if (spawnSpot == 38)
                {
                    Ped1 = World.CreatePed(1182156569, new Vector3(1181.056f, -1300.606f, 34.96743f), 0.7694706f);
                }
                if (spawnSpot == 39)
                {
                    Ped1 = World.CreatePed(-466345309, new Vector3(1108.950f, -1014.517f, 42.61939f), 0f);
                }
                if (spawnSpot == 40)
                {
                    Ped1 = World.CreatePed(991486725, new Vector3(830.8660f, -1013.453f, 26.68902f), 115.5717f);
                }
                if (spawnSpot == 41)
                {
                    Ped1 = World.CreatePed(-508849828, new Vector3(322.8263f, -612.2123f, 31.44038f), 39.40644f);
                }
                if (spawnSpot == 42)
                {
                    Ped1 = World.CreatePed(1006915658, new Vector3(135.3637f, -559.1404f, 43.86076f), 63.81544f);
                }
                if (spawnSpot == 43)
                {
                    Ped1 = World.CreatePed(-1513259816, new Vector3(101.2097f, -218.0714f, 54.63677f), 0.1061314f);
                }
                if (spawnSpot == 44)
                {
                    Ped1 = World.CreatePed(-239294183, new Vector3(160.9543f, -65.61021f, 68.23755f), 0f);
                }
                if (spawnSpot == 45)
                {
                    Ped1 = World.CreatePed(-1484715741, new Vector3(230.0804f, 123.5317f, 102.5997f), 2.002446f);
                }
                if (spawnSpot == 46)
                {
                    Ped1 = World.CreatePed(507392637, new Vector3(307.0792f, 197.3806f, 104.2014f), 0f);
                }
                if (spawnSpot == 47)
                {
                    Ped1 = World.CreatePed(507392637, new Vector3(330.4137f, 437.6111f, 145.2301f), 30.99993f);
                }
                if (spawnSpot == 48)
                {
                    Ped1 = World.CreatePed(1937203007, new Vector3(256.0157f, 760.4329f, 199.7014f), 2.278708f);
                }
                if (spawnSpot == 49)
                {
                    Ped1 = World.CreatePed(322310057, new Vector3(33.83566f, 857.8458f, 197.7604f), 4.902528E-06f);
                }
                if (spawnSpot == 50)
                {
                    Ped1 = World.CreatePed(1866942414, new Vector3(-99.40221f, 984.9735f, 235.7569f), -151.1290f);
                }
                if (spawnSpot == 51)
                {
                    Ped1 = World.CreatePed(-492622232, new Vector3(-156.8802f, 922.9816f, 235.6556f), 0.1399626f);
                }
                if (spawnSpot == 52)
                {
                    Ped1 = World.CreatePed(-1076715213, new Vector3(-194.1255f, 997.1273f, 231.7337f), 0f);
                }
                if (spawnSpot == 53)
                {
                    Ped1 = World.CreatePed(1358380044, new Vector3(-198.4722f, 1225.348f, 309.4979f), 70.99966f);
                }
                if (spawnSpot == 54)
                {
                    Ped1 = World.CreatePed(1358380044, new Vector3(-65.12587f, 1309.539f, 282.9485f), 33.99992f);
                }
                if (spawnSpot == 55)
                {
                    Ped1 = World.CreatePed(1358380044, new Vector3(-150.3615f, 1549.340f, 306.8250f), 51.99982f);
                }
                if (spawnSpot == 56)
                {
                    // The spots from 53 through 59 share one model hash and differ only in
                    // position and heading, so the model alone does not identify a spot.
                    Ped1 = World.CreatePed(1358380044, new Vector3(-322.7576f, 1371.407f, 347.5419f), 30.99993f);
                }
                if (spawnSpot == 57)
                {
                    Ped1 = World.CreatePed(1358380044, new Vector3(-463.5104f, 1094.391f, 327.6821f), 0.02553461f);
                }
                if (spawnSpot == 58)
                {
                    Ped1 = World.CreatePed(1358380044, new Vector3(-393.5225f, 1291.634f, 343.1358f), 0f);
                }
                if (spawnSpot == 59)
                {
                    Ped1 = World.CreatePed(1358380044, new Vector3(-481.8553f, 1552.311f, 383.0376f), 0f);
                }
                if (spawnSpot == 60)
                {
                    Ped1 = World.CreatePed(813893651, new Vector3(-440.1331f, 1583.924f, 358.1202f), 5.674791f);
                }
                if (spawnSpot == 61)
                {
                    Ped1 = World.CreatePed(813893651, new Vector3(-472.5787f, 1838.506f, 259.3749f), -0.2043463f);
                }
                if (spawnSpot == 62)
                {
                    Ped1 = World.CreatePed(813893651, new Vector3(-127.8454f, 2038.925f, 191.5688f), -0.112705f);
                }
                if (spawnSpot == 63)
                {
                    Ped1 = World.CreatePed(795497466, new Vector3(-86.13943f, 1954.646f, 188.3080f), 0.002310947f);
                }
                if (spawnSpot == 64)
                {
                    Ped1 = World.CreatePed(-1808665269, new Vector3(189.6836f, 2232.971f, 89.50361f), 0f);
                }
                if (spawnSpot == 65)
                {
                    Ped1 = World.CreatePed(-1714117555, new Vector3(232.7389f, 2491.438f, 54.79668f), 0f);
                }
                if (spawnSpot == 66)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(347.9976f, 2581.010f, 43.51955f), 0.07770633f);
                }
                if (spawnSpot == 67)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(730.0443f, 2564.977f, 75.29394f), 0f);
                }
                if (spawnSpot == 68)
                {
                    Ped1 = World.CreatePed(1822107721, new Vector3(882.4505f, 2441.373f, 50.64267f), -0.04208438f);
                }
                if (spawnSpot == 69)
                {
                    Ped1 = World.CreatePed(1822107721, new Vector3(1044.529f, 2485.782f, 49.41523f), 0f);
                }
                if (spawnSpot == 70)
                {
                    Ped1 = World.CreatePed(1822107721, new Vector3(1203.735f, 2661.157f, 37.81377f), -0.1037487f);
                }
                if (spawnSpot == 71)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(1224.897f, 2722.189f, 38.00416f), 0.5363152f);
                }
                if (spawnSpot == 72)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(1328.78f, 2743.212f, 51.46679f), 0f);
                }
                if (spawnSpot == 73)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(1611.782f, 3577.438f, 35.43482f), -56.99978f);
                }
                if (spawnSpot == 74)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(1781.681f, 3729.583f, 34.13792f), 0f);
                }
                if (spawnSpot == 75)
                {
                    Ped1 = World.CreatePed(1822107721, new Vector3(1955.137f, 3845.809f, 32.00923f), 0f);
                }
                if (spawnSpot == 76)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(1833.362f, 3936.805f, 33.12452f), 0f);
                }
                if (spawnSpot == 77)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(1942.176f, 4631.188f, 40.44596f), -1.632104f);
                }
                if (spawnSpot == 78)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(1903.859f, 4920.116f, 48.75985f), 0f);
                }
                if (spawnSpot == 79)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(2144.256f, 5090.679f, 45.29022f), 0.6374159f);
                }
                if (spawnSpot == 80)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(2423.145f, 5018.428f, 46.75170f), -1.200274f);
                }
                if (spawnSpot == 81)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(3292.423f, 5176.602f, 18.41537f), -42.68795f);
                }
                if (spawnSpot == 82)
                {
                    Ped1 = World.CreatePed(2064532783, new Vector3(3338.606f, 5478.198f, 19.74460f), 0f);
                }
                if (spawnSpot == 83)
                {
                    Ped1 = World.CreatePed(813893651, new Vector3(3341.648f, 5706.71f, 11.84208f), -1.739267f);
                }
                if (spawnSpot == 84)
                {
                    Ped1 = World.CreatePed(813893651, new Vector3(3169.835f, 5964.634f, 134.1355f), 14.50611f);
                }
                if (spawnSpot == 85)
                {
                    Ped1 = World.CreatePed(813893651, new Vector3(2841.24f, 5954.624f, 354.3778f), -4.335535f);
                }
                if (spawnSpot == 86)
                {
                    Ped1 = World.CreatePed(813893651, new Vector3(1835.237f, 6411.608f, 43.03324f), -0.1388133f);
                }
                if (spawnSpot == 87)
                {
                    Ped1 = World.CreatePed(-73600578, new Vector3(1727.008f, 6411.203f, 35.00254f), -83.99955f);
                }
                if (spawnSpot == 88)
                {
                    Ped1 = World.CreatePed(-1237168065, new Vector3(1531.603f, 6607.736f, 2.445555f), 0f);
                }
                if (spawnSpot == 89)
                {
                    Ped1 = World.CreatePed(914073350, new Vector3(1370.787f, 6561.209f, 13.94302f), 0f);
                }
                if (spawnSpot == 90)
                {
                    Ped1 = World.CreatePed(-86969715, new Vector3(1270.362f, 6589.446f, 2.187562f), 0f);
                }
                if (spawnSpot == 91)
                {
                    Ped1 = World.CreatePed(-86969715, new Vector3(421.1206f, 6477.979f, 28.81243f), 28.99994f);
                }
                if (spawnSpot == 92)
                {
                    Ped1 = World.CreatePed(-618860476, new Vector3(101.4653f, 6371.585f, 31.22577f), 0.1154924f);
                }
                if (spawnSpot == 93)
                {
                    Ped1 = World.CreatePed(-401698464, new Vector3(-101.8080f, 6416.064f, 31.47570f), 0f);
                }
                if (spawnSpot == 94)
                {
                    Ped1 = World.CreatePed(-52268862, new Vector3(-281.6286f, 6359.21f, 31.3811f), 0.03254404f);
                }
                if (spawnSpot == 95)
                {
                    Ped1 = World.CreatePed(-1206698129, new Vector3(-381.0052f, 6260.378f, 31.38305f), 16.16184f);
                }
                if (spawnSpot == 96)
                {
                    Ped1 = World.CreatePed(-806300485, new Vector3(-386.3306f, 6065.193f, 31.50012f), -58.36011f);
                }
                if (spawnSpot == 97)
                {
                    Ped1 = World.CreatePed(-208086447, new Vector3(-461.1916f, 6011.68f, 31.34052f), 0f);
                }
                if (spawnSpot == 98)
                {
                    Ped1 = World.CreatePed(-509558803, new Vector3(-622.7979f, 5849.251f, 23.18284f), -0.8086263f);
                }
                if (spawnSpot == 99)
                {
                    Ped1 = World.CreatePed(-902822792, new Vector3(-687.6693f, 5771.018f, 17.33096f), 0f);
                }
                if (spawnSpot == 100)
                {
                    Ped1 = World.CreatePed(-522462112, new Vector3(-743.546f, 5595.309f, 41.65522f), 11.83381f);
                }
                if (spawnSpot == 101)
                {
                    Ped1 = World.CreatePed(1324952405, new Vector3(-836.4056f, 5409.775f, 34.42988f), 0f);
                }
                if (spawnSpot == 102)
                {
                    Ped1 = World.CreatePed(-1593989291, new Vector3(-1433.421f, 5404.036f, 24.79688f), 0f);
                }
                if (spawnSpot == 103)
                {
                    Ped1 = World.CreatePed(-609128318, new Vector3(-1587.473f, 5205.043f, 4.002446f), -0.03658354f);
                }

                // Ped1 is assigned only inside a matching block, so this test covers the case
                // where nothing was created. The Exists check further skips a handle the game no
                // longer holds.
                if (Ped1 != null)
                {
                    if (Ped1.Exists())
                    {
                        // The hash of this name is computed once and then passed as the combat
                        // ability value to the target and to every guard.
                        int investigateHash = Function.Call<int>(Hash.GET_HASH_KEY, "AGGRESSIVE_INVESTIGATE");
                        Function.Call(Hash.SET_PED_COMBAT_ABILITY, Ped1, investigateHash);
                        
                        // Yields 1 or 2, so guards appear only when the roll is 2, which is about
                        // half of on-foot targets. All four guards are created at the target's
                        // position.
                        int guardRoll = random.Next(1, 3);
                        if (guardRoll == 2 | guardRoll == 3)
                        {
                            // Guards are created from model names rather than hashes. Each gets a
                            // different weapon with 9999 rounds, equipped at once.
                            Ped2 = World.CreatePed("s_m_m_highsec_01", Ped1.Position);
                            // This 250 is overwritten by the mission-entity setup below, so each
                            // guard ends at 200 health.
                            Ped2.Health = 250;
                            Ped2.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
                            Function.Call(Hash.SET_PED_COMBAT_ABILITY, Ped2, investigateHash);
                            // Ped2, Ped3 and Ped5 wander within radii of 35, 30 and 60 around the
                            // target's spawn position.
                            Ped2.Task.WanderAround(Ped1.Position, 35);

                            Ped3 = World.CreatePed("s_m_m_highsec_02", Ped1.Position);
                            Ped3.Health = 250;
                            Ped3.Weapons.Give(WeaponHash.MicroSMG, 9999, true, true);
                            Function.Call(Hash.SET_PED_COMBAT_ABILITY, Ped3, investigateHash);
                            Ped3.Task.WanderAround(Ped1.Position, 30);

                            Ped4 = World.CreatePed("s_m_m_highsec_02", Ped1.Position);
                            Ped4.Health = 250;
                            Ped4.Weapons.Give(WeaponHash.PumpShotgunMk2, 9999, true, true);
                            Function.Call(Hash.SET_PED_COMBAT_ABILITY, Ped4, investigateHash);
                            // Unlike the other guards, Ped4 wanders within a radius of 40 around
                            // the point held in Globals.xpos, ypos and zpos, not around Ped1's
                            // position.
                            Ped4.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40);

                            Ped5 = World.CreatePed("s_m_m_highsec_01", Ped1.Position);
                            Ped5.Health = 250;
                            Ped5.Weapons.Give(WeaponHash.AssaultSMG, 9999, true, true);
                            Function.Call(Hash.SET_PED_COMBAT_ABILITY, Ped5, investigateHash);
                            Ped5.Task.WanderAround(Ped1.Position, 60);

                            // Marking each guard as a mission entity and persistent keeps the game
                            // from despawning it during the job; the cleanup stage deletes it
                            // explicitly.
                            Function.Call(Hash.SET_ENTITY_AS_MISSION_ENTITY, Ped2, true);
                            Ped2.IsPersistent = true;
                            Ped2.Health = 200;
                            Ped2.AddBlip();
                            // Guards get small red blips at 0.6 scale, separate from the target's
                            // blip, which also draws a route.
                            Ped2.CurrentBlip.Color = BlipColor.Red;
                            Ped2.CurrentBlip.Scale = 0.6f;

                            Function.Call(Hash.SET_ENTITY_AS_MISSION_ENTITY, Ped3, true);
                            Ped3.IsPersistent = true;
                            Ped3.Health = 200;
                            Ped3.AddBlip();
                            Ped3.CurrentBlip.Color = BlipColor.Red;
                            Ped3.CurrentBlip.Scale = 0.6f;

                            Function.Call(Hash.SET_ENTITY_AS_MISSION_ENTITY, Ped4, true);
                            Ped4.IsPersistent = true;
                            Ped4.Health = 200;
                            Ped4.AddBlip();
                            Ped4.CurrentBlip.Color = BlipColor.Red;
                            Ped4.CurrentBlip.Scale = 0.6f;

                            Function.Call(Hash.SET_ENTITY_AS_MISSION_ENTITY, Ped5, true);
                            Ped5.IsPersistent = true;
                            Ped5.Health = 200;
                            Ped5.AddBlip();
                            Ped5.CurrentBlip.Color = BlipColor.Red;
                            Ped5.CurrentBlip.Scale = 0.6f;
                        }

                        // The music event is prepared, given a second, then triggered. The cleanup
                        // stage cancels this same event.
                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "MIC3_MISSION_START");
                        Script.Wait(1000);
                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "MIC3_MISSION_START");
                        Script.Wait(1000);

                        // One-second waits separate the start sound, the shard and Lester's text
                        // message.
                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                        // Shows the job title and instruction as a big message for 5000 ms.
                        BigMessageThread.MessageInstance.ShowSimpleShard("Assassination", "Assassinate the target for Lester.", 5000);
                        Script.Wait(1000);

                        // The street name is read from the target's spawn position, before it
                        // starts wandering.
                        string street = World.GetStreetName(Ped1.Position);
                        SendPictureNotification("The target is at " + street + ", take them out.", "CHAR_LESTER", 0, 1, "Lester", "");
                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

                        // The target is set up after the messages. It becomes a mission entity and
                        // persistent so it stays until deleted, gets 200 health, and gets a red
                        // blip with sprite 432 whose ShowRoute draws a GPS route to it.
                        Function.Call(Hash.SET_ENTITY_AS_MISSION_ENTITY, Ped1, true);
                        Ped1.IsPersistent = true;
                        Ped1.Health = 200;
                        Ped1.AddBlip();
                        Ped1.CurrentBlip.Sprite = (BlipSprite)432;
                        Ped1.CurrentBlip.Color = BlipColor.Red;
                        Ped1.CurrentBlip.ShowRoute = true;
                        // Gives a pistol with 1000 rounds, not equipped yet, then starts the
                        // target wandering from where it stands.
                        Ped1.Weapons.Give(WeaponHash.PistolMk2, 1000, false, true);
                        Ped1.Task.WanderAround();
                    }
                }
                // Reached when no ped was created. Lester reports that no target is available,
                // both progress values return to 0 and black and black2 to false, so the while
                // loop below is skipped and the method returns with nothing spawned.
                if (Ped1 == null)
                    {
                        SendPictureNotification("There's no targets available at the moment, check back soon.", "CHAR_LESTER", 0, 1, "Lester", "");
                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                        progress = 0;
                        Globals.progress = 0;
                        black = false;
                        black2 = false;
                    }
            }

            // Vehicle branch: the target drives a spawned vehicle instead of standing at a fixed
            // spot, and no guards are created.
            if (targetPlacement == 2 | targetPlacement == 3)
            {
                // The vehicle is created at a point around the player using a 2500 radius. After a
                // two-second wait it is moved onto a street and then onto the ground.
                Van4 = World.CreateVehicle(-1255452397, Game.Player.Character.Position.Around(2500f));
                Script.Wait(2000);
                Van4.PlaceOnNextStreet();
                Van4.PlaceOnGround();
                // Persistence keeps Van4 from being despawned; the cleanup stage deletes it if it
                // still exists.
                Van4.IsPersistent = true;

                // A random pedestrian is created at the vehicle's position and seated as its
                // driver, and that pedestrian becomes the target.
                Ped1 = World.CreateRandomPed(Van4.Position);
                Ped1.SetIntoVehicle(Van4, VehicleSeat.Driver);
                // Driver ability is set to 100. The wander task then drives at speed 20 with a
                // driving-style value of 447, passed unchanged.
                Function.Call(Hash.SET_DRIVER_ABILITY, Ped1, 100f);
                Function.Call(Hash.TASK_VEHICLE_DRIVE_WANDER, Ped1, Van4, 20f, 447);

                Function.Call(Hash.PREPARE_MUSIC_EVENT, "MIC3_MISSION_START");
                Script.Wait(1000);
                Function.Call(Hash.TRIGGER_MUSIC_EVENT, "MIC3_MISSION_START");
                Script.Wait(1000);

                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                BigMessageThread.MessageInstance.ShowSimpleShard("Assassination", "Assassinate the target for Lester.", 5000);
                Script.Wait(1000);
                // Unlike the on-foot branch, the message names no street; the route blip set below
                // locates the target.
                SendPictureNotification("I've pinged you the location of the target, take them out.", "CHAR_LESTER", 0, 1, "Lester", "");
                Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");

                // The setup matches the on-foot target, except that no wander task is issued here,
                // so the driving task started above stays in effect.
                Function.Call(Hash.SET_ENTITY_AS_MISSION_ENTITY, Ped1, true);
                Ped1.IsPersistent = true;
                Ped1.Health = 200;
                Ped1.AddBlip();
                Ped1.CurrentBlip.Sprite = (BlipSprite)432;
                Ped1.CurrentBlip.Color = BlipColor.Red;
                Ped1.CurrentBlip.ShowRoute = true;
                Ped1.Weapons.Give(WeaponHash.PistolMk2, 1000, false, true);
                // Sets the same flag values already set at the start of the method.
                black = true;
                Globals.progress = 1;
                progress = 1;
            }

            // Runs while black is true. Within this method, black is cleared inside the loop only
            // in the stage 2 cleanup, right before the return.
            while (black)
            {
                // Script.Wait yields to the game so the world keeps updating between checks; a
                // loop without it would hold up the game's frame.
                Script.Wait(5);
                // TickWhile is called once per pass, before the stage checks.
                TickWhile();

                // Stage 1 reshows the subtitle on every pass while the target lives. On death it
                // removes the target's blip if one is present and moves to stage 2, which is then
                // checked in the same pass.
                if (progress == 1)
                {
                    if (Ped1.IsAlive)
                    {
                        UI.ShowSubtitle("Assassinate the ~r~target.", 5000);
                    }
                    if (Ped1.IsDead)
                    {
                        // Both null and Exists are checked because the blip may be absent or
                        // already removed.
                        if (Ped1.CurrentBlip != null)
                        {
                            if (Ped1.CurrentBlip.Exists())
                            {
                                Ped1.CurrentBlip.Remove();
                            }
                        }
                        // Only progress moves to 2 here, so Globals.progress stays 1 throughout
                        // stage 2 until the cleanup sets it to 0.
                        progress = 2;
                    }
                }
                if (progress == 2)
                {
                    // Distance is measured from the player to Ped1. For example, at 149.9 the
                    // player is told to leave, at exactly 150.0 neither test passes on that pass,
                    // and at 151 cleanup runs.
                    if (Game.Player.Character.Position.DistanceTo(Ped1.Position) < 150f)
                    {
                        UI.ShowSubtitle("Leave the area.", 5000);
                    }
                    if (Game.Player.Character.Position.DistanceTo(Ped1.Position) > 150f)
                    {
                        // An empty subtitle replaces the leave-the-area text.
                        UI.ShowSubtitle("", 5000);

                        // Cleanup handles each entity the same way. It skips a null one, removes
                        // the blip only if it exists, and deletes the entity only if the game
                        // still has it. Which of these exist depends on the branch and the guard
                        // roll, so every one is checked before use.
                        if (Ped1 != null)
                        {
                            if (Ped1.CurrentBlip != null)
                            {
                                if (Ped1.CurrentBlip.Exists())
                                {
                                    Ped1.CurrentBlip.Remove();
                                }
                            }
                            if (Ped1.Exists())
                            {
                                Ped1.Delete();
                            }
                        }
                        if (Ped2 != null)
                        {
                            if (Ped2.CurrentBlip != null)
                            {
                                if (Ped2.CurrentBlip.Exists())
                                {
                                    Ped2.CurrentBlip.Remove();
                                }
                            }
                            if (Ped2.Exists())
                            {
                                Ped2.Delete();
                            }
                        }
                        if (Ped3 != null)
                        {
                            if (Ped3.CurrentBlip != null)
                            {
                                if (Ped3.CurrentBlip.Exists())
                                {
                                    Ped3.CurrentBlip.Remove();
                                }
                            }
                            if (Ped3.Exists())
                            {
                                Ped3.Delete();
                            }
                        }
                        if (Ped4 != null)
                        {
                            if (Ped4.CurrentBlip != null)
                            {
                                if (Ped4.CurrentBlip.Exists())
                                {
                                    Ped4.CurrentBlip.Remove();
                                }
                            }
                            if (Ped4.Exists())
                            {
                                Ped4.Delete();
                            }
                        }
                        if (Ped5 != null)
                        {
                            if (Ped5.CurrentBlip != null)
                            {
                                if (Ped5.CurrentBlip.Exists())
                                {
                                    Ped5.CurrentBlip.Remove();
                                }
                            }
                            if (Ped5.Exists())
                            {
                                Ped5.Delete();
                            }
                        }

                        // The null and Exists checks cover a vehicle that was never created in
                        // this call or is already gone.
                        if (Van4 != null)
                        {
                            if (Van4.Exists())
                            {
                                Van4.Delete();
                            }
                        }

                        // The stop track is prepared and triggered after half a second, then both
                        // music events are cancelled so neither stays pending.
                        Function.Call(Hash.PREPARE_MUSIC_EVENT, "MIC3_STOP_TRACK");
                        Script.Wait(500);
                        Function.Call(Hash.TRIGGER_MUSIC_EVENT, "MIC3_STOP_TRACK");
                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "MIC3_MISSION_START");
                        Function.Call(Hash.CANCEL_MUSIC_EVENT, "MIC3_STOP_TRACK");

                        // All flags and both progress values are reset before the pass messages,
                        // so nothing is left running in a later stage.
                        black = false;
                        black2 = false;
                        Globals.progress = 0;
                        progress = 0;

                        // Plays the pass sound and shows a black-and-yellow JOB PASSED shard for
                        // 5000 ms. The three-second wait then separates it from Lester's message.
                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
                        BigMessageThread.MessageInstance.ShowColoredShard("JOB PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
                        Script.Wait(3000);

                        SendPictureNotification("Great work, I've deposited $5000 in to your account.", "CHAR_LESTER", 0, 1, "Lester", "");
                        Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
                        // The 5000 payout happens only on this path, which is reached once the
                        // target is dead and the player has moved more than 150 away.
                        Game.Player.Money += 5000;
                        // Returning here skips the per-pass blip checks below, which would
                        // otherwise run on entities that were just deleted.
                        return;
                    }
                }
                // On every pass, each ped that is not null and has died has its blip removed, so
                // guards killed during stage 1 drop off the map before the job ends.
                if (Ped1 != null)
                {
                    if (Ped1.IsDead && Ped1.CurrentBlip.Exists())
                    {
                        Ped1.CurrentBlip.Remove();
                    }
                }
                if (Ped2 != null)
                {
                    if (Ped2.IsDead && Ped2.CurrentBlip.Exists())
                    {
                        Ped2.CurrentBlip.Remove();
                    }
                }
                if (Ped3 != null)
                {
                    if (Ped3.IsDead && Ped3.CurrentBlip.Exists())
                    {
                        Ped3.CurrentBlip.Remove();
                    }
                }
                if (Ped4 != null)
                {
                    if (Ped4.IsDead && Ped4.CurrentBlip.Exists())
                    {
                        Ped4.CurrentBlip.Remove();
                    }
                }
                if (Ped5 != null)
                {
                    if (Ped5.IsDead && Ped5.CurrentBlip.Exists())
                    {
                        Ped5.CurrentBlip.Remove();
                    }
                }
            }
        }
    }
}
