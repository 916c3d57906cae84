/*
 * Spawns a fixed set of armed peds whenever the heisttype field is set, storing them in the
 * partial class's shared fields g1–g33 and p1–p16 so that other methods can reach them later. Each
 * model is requested and polled until it is loaded before any ped of that model is created. The 33
 * g peds are then created, given blips and weapons, and g12–g33 are passed through one extra
 * native call. When heisttype is "dumb", 16 p peds are also spawned and left looping a cower
 * animation. When it is "FALSE", the g peds are released to the game and given a second set of
 * blips.
 */
using System.Drawing;
using GTA;
using GTA.Math;
using GTA.Native;
using System.Windows.Forms;
using NAudio;
using NativeUI;

namespace Gestures
{
    public partial class Gestures : Script
    {
        //Casino
        private void CasinoPeds()
        {
            // Nothing happens when heisttype is null. Any other value, even one that is neither
            // "dumb" nor "FALSE", still spawns, blips and arms all 33 g peds. The string tests
            // below use ==, which is an exact, case-sensitive comparison, so values such as
            // "false" or "Dumb" get only this common setup.
            if (heisttype != null)
            {
                // The model is requested once and then polled every 50 ms through Wait, which lets
                // the game keep running while the model streams in. The loop has no time limit, so
                // the method does not continue until IsLoaded is true. Every g ped below uses this
                // same model.
                new Model(-1094177627).Request();
                while (!new Model(-1094177627).IsLoaded) Wait(50);
                // CreatePed takes the model, a world position and a heading in degrees, and the
                // heading may be negative, as in -115.1697 for g2. The results are stored in class
                // fields, so these peds stay reachable from the partial class's other methods
                // after this one returns.
                g1 = World.CreatePed(new Model(-1094177627), new Vector3(2498.671f, -268.5232f, -59.10853f), 115.0357f);
                g2 = World.CreatePed(new Model(-1094177627), new Vector3(2481.342f, -264.7871f, -59.10849f), -115.1697f);
                g3 = World.CreatePed(new Model(-1094177627), new Vector3(2494.267f, -255.6527f, -59.10849f), 168.9982f);
                // g4, at Z -59.70852, stands 0.6 lower than g1–g3, which are at about -59.1. Each
                // position is written out in full, so moving one ped means editing only its own
                // Vector3.
                g4 = World.CreatePed(new Model(-1094177627), new Vector3(2516.066f, -259.7533f, -59.70852f), 56.77402f);
                g5 = World.CreatePed(new Model(-1094177627), new Vector3(2484.925f, -237.0195f, -60.10867f), -173.9979f);
                g6 = World.CreatePed(new Model(-1094177627), new Vector3(2522.639f, -237.5757f, -60.70961f), 56.7986f);
                g7 = World.CreatePed(new Model(-1094177627), new Vector3(2499.55f, -249.8126f, -59.70852f), -163.3764f);
                g8 = World.CreatePed(new Model(-1094177627), new Vector3(2480.174f, -249.205f, -59.70855f), 68.99972f);
                g9 = World.CreatePed(new Model(-1094177627), new Vector3(2513.052f, -241.1082f, -60.31847f), 176.1608f);
                g10 = World.CreatePed(new Model(-1094177627), new Vector3(2478.733f, -255.6212f, -59.70855f), -44.99982f);
                g11 = World.CreatePed(new Model(-1094177627), new Vector3(2490.152f, -240.5188f, -59.70855f), 38.99989f);
                // From g12 the heights change: g12–g18 sit at about Z -70.7, g19–g22 at -64.7,
                // g23–g30 at -58.7 and g31–g33 at -55.1. By contrast, g1–g11 lie between -59.1 and
                // -60.7.
                g12 = World.CreatePed(new Model(-1094177627), new Vector3(2485.038f, -275.715f, -70.69424f), 149.4454f);
                g13 = World.CreatePed(new Model(-1094177627), new Vector3(2489.33f, -260.1689f, -70.69424f), 7.058841f);
                g14 = World.CreatePed(new Model(-1094177627), new Vector3(2468.713f, -266.9146f, -70.69421f), -1.486978f);
                g15 = World.CreatePed(new Model(-1094177627), new Vector3(2479.832f, -265.8128f, -70.66293f), 2.006652f);
                g16 = World.CreatePed(new Model(-1094177627), new Vector3(2480.855f, -274.9241f, -70.69418f), 115.0071f);
                g17 = World.CreatePed(new Model(-1094177627), new Vector3(2520.791f, -280.7255f, -70.72305f), -88.95301f);
                g18 = World.CreatePed(new Model(-1094177627), new Vector3(2510.687f, -276.0374f, -70.72025f), 1.924761f);
                g19 = World.CreatePed(new Model(-1094177627), new Vector3(2521.149f, -280.6953f, -64.72281f), -88.99934f);
                // g20, g21 and g22 share Z -64.72294 and stand within about 4.5 units of one
                // another, for example 2.6 units between g20 and g21. Their headings, -1.0, 86.9
                // and 170.1, are roughly 90 degrees apart.
                g20 = World.CreatePed(new Model(-1094177627), new Vector3(2550.907f, -286.6351f, -64.72294f), -1.001251f);
                g21 = World.CreatePed(new Model(-1094177627), new Vector3(2548.824f, -288.208f, -64.72294f), 86.92088f);
                g22 = World.CreatePed(new Model(-1094177627), new Vector3(2553.233f, -288.603f, -64.72294f), 170.0612f);
                g23 = World.CreatePed(new Model(-1094177627), new Vector3(2535.202f, -271.9637f, -58.72299f), -3.299002f);
                g24 = World.CreatePed(new Model(-1094177627), new Vector3(2538.406f, -277.6282f, -58.72299f), -90.02863f);
                g25 = World.CreatePed(new Model(-1094177627), new Vector3(2533.786f, -276.0144f, -58.72299f), -4.257464f);
                g26 = World.CreatePed(new Model(-1094177627), new Vector3(2531.921f, -283.2404f, -58.72299f), 172.3004f);
                g27 = World.CreatePed(new Model(-1094177627), new Vector3(2504.577f, -273.8023f, -58.72299f), -167.9974f);
                g28 = World.CreatePed(new Model(-1094177627), new Vector3(2518.446f, -283.7182f, -58.72299f), 85.99924f);
                g29 = World.CreatePed(new Model(-1094177627), new Vector3(2532.173f, -287.1794f, -58.72299f), -79.99892f);
                g30 = World.CreatePed(new Model(-1094177627), new Vector3(2520.403f, -290.9537f, -58.72299f), -93.69349f);
                g31 = World.CreatePed(new Model(-1094177627), new Vector3(2495.604f, -237.6307f, -55.12385f), 125.5998f);
                g32 = World.CreatePed(new Model(-1094177627), new Vector3(2492.948f, -245.5374f, -55.12381f), -89.65182f);
                // g33 has a heading of exactly 0.0. Along with g31 and g32 it is one of three peds
                // at Z about -55.12, the highest in the list.
                g33 = World.CreatePed(new Model(-1094177627), new Vector3(2508.99f, -246.9241f, -55.12317f), 0.0f);
                // Only the exact string "dumb" takes this branch. All 14 distinct models for
                // p1–p16 are loaded before any p ped is created, so each CreatePed below finds its
                // model ready. p1 and p6 share one model and p8 and p9 share another, which is why
                // 16 peds need only 14 requests.
                if (heisttype == "dumb")
                {
                    // This repeats the request-then-poll pattern once per model. Each loop blocks
                    // in 50 ms steps until its model is loaded before the next request is issued,
                    // so the 14 loads happen one after another rather than together.
                    new Model(-1156746507).Request();
                    while (!new Model(-1156746507).IsLoaded) Wait(50);
                    new Model(1438999163).Request();
                    while (!new Model(1438999163).IsLoaded) Wait(50);
                    new Model(-1054459573).Request();
                    while (!new Model(-1054459573).IsLoaded) Wait(50);
                    new Model(951767867).Request();
                    while (!new Model(951767867).IsLoaded) Wait(50);
                    new Model(-215821512).Request();
                    while (!new Model(-215821512).IsLoaded) Wait(50);
                    new Model(1823868411).Request();
                    while (!new Model(1823868411).IsLoaded) Wait(50);
                    new Model(1866942414).Request();
                    while (!new Model(1866942414).IsLoaded) Wait(50);
                    new Model(322310057).Request();
                    while (!new Model(322310057).IsLoaded) Wait(50);
                    new Model(-1249529321).Request();
                    while (!new Model(-1249529321).IsLoaded) Wait(50);
                    new Model(-609128318).Request();
                    while (!new Model(-609128318).IsLoaded) Wait(50);
                    new Model(-1963705054).Request();
                    while (!new Model(-1963705054).IsLoaded) Wait(50);
                    new Model(10751269).Request();
                    while (!new Model(10751269).IsLoaded) Wait(50);
                    new Model(-1023672578).Request();
                    while (!new Model(-1023672578).IsLoaded) Wait(50);
                    // -2018356203 is the last of the 14 loads. No p ped is created until this loop
                    // ends.
                    new Model(-2018356203).Request();
                    while (!new Model(-2018356203).IsLoaded) Wait(50);
                    // This native call receives the same animation dictionary name that every
                    // PlayAnimation call below uses. It is issued after the model loads and before
                    // any p ped exists.
                    Function.Call((Hash)0xD3BD40951412FEF6, "mp_missheist_countrybank@cower");
                    // The p peds all sit between Z -58.7 and -61.1. That is the height band of
                    // g1–g11, not the lower levels used by g12–g22.
                    p1 = World.CreatePed(new Model(-1156746507), new Vector3(2488.991f, -268.3731f, -59.10853f), -146.2787f);
                    p2 = World.CreatePed(new Model(1438999163), new Vector3(2486.435f, -283.8953f, -58.70789f), 20.98662f);
                    p3 = World.CreatePed(new Model(-1054459573), new Vector3(2490.663f, -258.6454f, -59.10853f), -173.8137f);
                    p4 = World.CreatePed(new Model(951767867), new Vector3(2482.488f, -261.8955f, -59.10849f), -38.93665f);
                    p5 = World.CreatePed(new Model(-215821512), new Vector3(2496.258f, -262.1552f, -59.10851f), 56.54084f);
                    p6 = World.CreatePed(new Model(-1156746507), new Vector3(2510.71f, -259.36f, -59.70852f), 37.46746f);
                    p7 = World.CreatePed(new Model(1823868411), new Vector3(2510.833f, -252.9272f, -59.30842f), -10.73451f);
                    p8 = World.CreatePed(new Model(1866942414), new Vector3(2501.784f, -243.4485f, -59.30842f), -44.44104f);
                    p9 = World.CreatePed(new Model(1866942414), new Vector3(2516.269f, -244.0472f, -60.31783f), 12.99999f);
                    p10 = World.CreatePed(new Model(322310057), new Vector3(2515.624f, -236.8134f, -60.31791f), -45.54929f);
                    // p11 has a heading of 0.0 and sits at Z -61.10852, which it shares with p12
                    // as the lowest height among the p peds.
                    p11 = World.CreatePed(new Model(-1249529321), new Vector3(2522.755f, -232.4847f, -61.10852f), 0.0f);
                    p12 = World.CreatePed(new Model(-609128318), new Vector3(2521.097f, -227.9572f, -61.10852f), -128.7569f);
                    p13 = World.CreatePed(new Model(-1963705054), new Vector3(2510.638f, -230.4083f, -60.31774f), -14.99999f);
                    // p14 and p15 share Z -60.50872 and stand about 5.5 units apart (dx 4.586, dy
                    // 3.040).
                    p14 = World.CreatePed(new Model(10751269), new Vector3(2480.856f, -235.5549f, -60.50872f), 100.9897f);
                    p15 = World.CreatePed(new Model(-1023672578), new Vector3(2476.27f, -238.5947f, -60.50872f), 7.000006f);
                    p16 = World.CreatePed(new Model(-2018356203), new Vector3(2526.237f, -244.4358f, -60.31855f), 94.99902f);
                    // Setting CanBeTargetted to false stops the player's aim from locking onto a p
                    // ped. All 16 peds get this before any animation is started.
                    p1.CanBeTargetted = false;
                    p2.CanBeTargetted = false;
                    p3.CanBeTargetted = false;
                    p4.CanBeTargetted = false;
                    p5.CanBeTargetted = false;
                    p6.CanBeTargetted = false;
                    p7.CanBeTargetted = false;
                    p8.CanBeTargetted = false;
                    p9.CanBeTargetted = false;
                    p10.CanBeTargetted = false;
                    p11.CanBeTargetted = false;
                    p12.CanBeTargetted = false;
                    p13.CanBeTargetted = false;
                    p14.CanBeTargetted = false;
                    p15.CanBeTargetted = false;
                    p16.CanBeTargetted = false;
                    // For each p ped, AlwaysKeepTask and BlockPermanentEvents are set before its
                    // animation starts. This makes the ped hold on to the animation task rather
                    // than drop it to react to events around it.
                    p1.AlwaysKeepTask = true;
                    p1.BlockPermanentEvents = true;
                    // PlayAnimation plays cower_loop from the dictionary named above, with 1 for
                    // both rate arguments and a duration of -1 rather than a count of
                    // milliseconds. Every p ped receives the same arguments.
                    p1.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p2.AlwaysKeepTask = true;
                    p2.BlockPermanentEvents = true;
                    p2.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p3.AlwaysKeepTask = true;
                    p3.BlockPermanentEvents = true;
                    p3.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p4.AlwaysKeepTask = true;
                    p4.BlockPermanentEvents = true;
                    p4.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p5.AlwaysKeepTask = true;
                    p5.BlockPermanentEvents = true;
                    p5.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p6.AlwaysKeepTask = true;
                    p6.BlockPermanentEvents = true;
                    p6.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p7.AlwaysKeepTask = true;
                    p7.BlockPermanentEvents = true;
                    p7.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p8.AlwaysKeepTask = true;
                    p8.BlockPermanentEvents = true;
                    p8.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p9.AlwaysKeepTask = true;
                    p9.BlockPermanentEvents = true;
                    p9.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p10.AlwaysKeepTask = true;
                    p10.BlockPermanentEvents = true;
                    p10.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p11.AlwaysKeepTask = true;
                    p11.BlockPermanentEvents = true;
                    p11.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p12.AlwaysKeepTask = true;
                    p12.BlockPermanentEvents = true;
                    p12.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p13.AlwaysKeepTask = true;
                    p13.BlockPermanentEvents = true;
                    p13.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p14.AlwaysKeepTask = true;
                    p14.BlockPermanentEvents = true;
                    p14.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    p15.AlwaysKeepTask = true;
                    p15.BlockPermanentEvents = true;
                    p15.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                    // p16 is the last p ped. The p fields are assigned only on this "dumb" path,
                    // so for any other heisttype they keep whatever they held before this call.
                    p16.AlwaysKeepTask = true;
                    p16.BlockPermanentEvents = true;
                    p16.Task.PlayAnimation("mp_missheist_countrybank@cower", "cower_loop", 1f, -1, true, 1f);
                }
                // This test is already satisfied by the enclosing one, so the block runs for every
                // non-null heisttype, including "dumb" and "FALSE". Each g ped gets a red blip at
                // scale 0.5, marked short-range, which the game shows on the radar only when the
                // player is near.
                if (heisttype != null)
                {
                    // AddBlip comes first in each group because the three settings after it act on
                    // CurrentBlip, the blip that AddBlip attaches to the ped.
                    g1.AddBlip();
                    g1.CurrentBlip.Color = BlipColor.Red;
                    // A scale of 0.5 draws these blips at half size. The "FALSE" block further
                    // down uses 0.7 for its blips.
                    g1.CurrentBlip.Scale = 0.5f;
                    g1.CurrentBlip.IsShortRange = true;
                    g2.AddBlip();
                    g2.CurrentBlip.Color = BlipColor.Red;
                    g2.CurrentBlip.Scale = 0.5f;
                    g2.CurrentBlip.IsShortRange = true;
                    g3.AddBlip();
                    g3.CurrentBlip.Color = BlipColor.Red;
                    g3.CurrentBlip.Scale = 0.5f;
                    g3.CurrentBlip.IsShortRange = true;
                    g4.AddBlip();
                    g4.CurrentBlip.Color = BlipColor.Red;
                    g4.CurrentBlip.Scale = 0.5f;
                    g4.CurrentBlip.IsShortRange = true;
                    g5.AddBlip();
                    g5.CurrentBlip.Color = BlipColor.Red;
                    g5.CurrentBlip.Scale = 0.5f;
                    g5.CurrentBlip.IsShortRange = true;
                    g6.AddBlip();
                    g6.CurrentBlip.Color = BlipColor.Red;
                    g6.CurrentBlip.Scale = 0.5f;
                    g6.CurrentBlip.IsShortRange = true;
                    g7.AddBlip();
                    g7.CurrentBlip.Color = BlipColor.Red;
                    g7.CurrentBlip.Scale = 0.5f;
                    g7.CurrentBlip.IsShortRange = true;
                    g8.AddBlip();
                    g8.CurrentBlip.Color = BlipColor.Red;
                    g8.CurrentBlip.Scale = 0.5f;
                    g8.CurrentBlip.IsShortRange = true;
                    g9.AddBlip();
                    g9.CurrentBlip.Color = BlipColor.Red;
                    g9.CurrentBlip.Scale = 0.5f;
                    g9.CurrentBlip.IsShortRange = true;
                    g10.AddBlip();
                    g10.CurrentBlip.Color = BlipColor.Red;
                    g10.CurrentBlip.Scale = 0.5f;
                    g10.CurrentBlip.IsShortRange = true;
                    g11.AddBlip();
                    g11.CurrentBlip.Color = BlipColor.Red;
                    g11.CurrentBlip.Scale = 0.5f;
                    g11.CurrentBlip.IsShortRange = true;
                    g12.AddBlip();
                    g12.CurrentBlip.Color = BlipColor.Red;
                    g12.CurrentBlip.Scale = 0.5f;
                    g12.CurrentBlip.IsShortRange = true;
                    g13.AddBlip();
                    g13.CurrentBlip.Color = BlipColor.Red;
                    g13.CurrentBlip.Scale = 0.5f;
                    g13.CurrentBlip.IsShortRange = true;
                    g14.AddBlip();
                    g14.CurrentBlip.Color = BlipColor.Red;
                    g14.CurrentBlip.Scale = 0.5f;
                    g14.CurrentBlip.IsShortRange = true;
                    g15.AddBlip();
                    g15.CurrentBlip.Color = BlipColor.Red;
                    g15.CurrentBlip.Scale = 0.5f;
                    g15.CurrentBlip.IsShortRange = true;
                    g16.AddBlip();
                    g16.CurrentBlip.Color = BlipColor.Red;
                    g16.CurrentBlip.Scale = 0.5f;
                    g16.CurrentBlip.IsShortRange = true;
                    g17.AddBlip();
                    g17.CurrentBlip.Color = BlipColor.Red;
                    g17.CurrentBlip.Scale = 0.5f;
                    g17.CurrentBlip.IsShortRange = true;
                    g18.AddBlip();
                    g18.CurrentBlip.Color = BlipColor.Red;
                    g18.CurrentBlip.Scale = 0.5f;
                    g18.CurrentBlip.IsShortRange = true;
                    g19.AddBlip();
                    g19.CurrentBlip.Color = BlipColor.Red;
                    g19.CurrentBlip.Scale = 0.5f;
                    g19.CurrentBlip.IsShortRange = true;
                    g20.AddBlip();
                    g20.CurrentBlip.Color = BlipColor.Red;
                    g20.CurrentBlip.Scale = 0.5f;
                    g20.CurrentBlip.IsShortRange = true;
                    g21.AddBlip();
                    g21.CurrentBlip.Color = BlipColor.Red;
                    g21.CurrentBlip.Scale = 0.5f;
                    g21.CurrentBlip.IsShortRange = true;
                    g22.AddBlip();
                    g22.CurrentBlip.Color = BlipColor.Red;
                    g22.CurrentBlip.Scale = 0.5f;
                    g22.CurrentBlip.IsShortRange = true;
                    g23.AddBlip();
                    g23.CurrentBlip.Color = BlipColor.Red;
                    g23.CurrentBlip.Scale = 0.5f;
                    g23.CurrentBlip.IsShortRange = true;
                    g24.AddBlip();
                    g24.CurrentBlip.Color = BlipColor.Red;
                    g24.CurrentBlip.Scale = 0.5f;
                    g24.CurrentBlip.IsShortRange = true;
                    g25.AddBlip();
                    g25.CurrentBlip.Color = BlipColor.Red;
                    g25.CurrentBlip.Scale = 0.5f;
                    g25.CurrentBlip.IsShortRange = true;
                    g26.AddBlip();
                    g26.CurrentBlip.Color = BlipColor.Red;
                    g26.CurrentBlip.Scale = 0.5f;
                    g26.CurrentBlip.IsShortRange = true;
                    g27.AddBlip();
                    g27.CurrentBlip.Color = BlipColor.Red;
                    g27.CurrentBlip.Scale = 0.5f;
                    g27.CurrentBlip.IsShortRange = true;
                    g28.AddBlip();
                    g28.CurrentBlip.Color = BlipColor.Red;
                    g28.CurrentBlip.Scale = 0.5f;
                    g28.CurrentBlip.IsShortRange = true;
                    g29.AddBlip();
                    g29.CurrentBlip.Color = BlipColor.Red;
                    g29.CurrentBlip.Scale = 0.5f;
                    g29.CurrentBlip.IsShortRange = true;
                    g30.AddBlip();
                    g30.CurrentBlip.Color = BlipColor.Red;
                    g30.CurrentBlip.Scale = 0.5f;
                    g30.CurrentBlip.IsShortRange = true;
                    g31.AddBlip();
                    g31.CurrentBlip.Color = BlipColor.Red;
                    g31.CurrentBlip.Scale = 0.5f;
                    g31.CurrentBlip.IsShortRange = true;
                    g32.AddBlip();
                    g32.CurrentBlip.Color = BlipColor.Red;
                    g32.CurrentBlip.Scale = 0.5f;
                    g32.CurrentBlip.IsShortRange = true;
                    // g33 closes the list. Adding a ped to this set means adding a field, a
                    // CreatePed line, a blip group here, a weapon line and, if it should be
                    // released for "FALSE", lines in both of those later blocks.
                    g33.AddBlip();
                    g33.CurrentBlip.Color = BlipColor.Red;
                    g33.CurrentBlip.Scale = 0.5f;
                    g33.CurrentBlip.IsShortRange = true;
                }
                // Every ped is given 9999 rounds with true as the third argument. The
                // SpecialCarbine goes to g1–g9 and g21–g33 (22 peds) and the PumpShotgun to
                // g10–g20 (11 peds).
                g1.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
                g2.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
                g3.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
                g4.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
                g5.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
                g6.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
                g7.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
                g8.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
                g9.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
                // g10 is the only shotgun ped whose last argument is true. From g11 through g27
                // that argument is false.
                g10.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, true);
                g11.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, false);
                g12.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, false);
                g13.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, false);
                g14.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, false);
                g15.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, false);
                g16.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, false);
                g17.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, false);
                g18.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, false);
                g19.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, false);
                g20.Weapons.Give(WeaponHash.PumpShotgun, 9999, true, false);
                // g21 switches back to the SpecialCarbine, which every ped from g21 to g33
                // carries.
                g21.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                g22.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                g23.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                g24.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                g25.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                g26.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                g27.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                // g28 passes true as the last argument, the only ped after g10 to do so, which
                // matches g1–g10.
                g28.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, true);
                g29.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                g30.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                g31.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                g32.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                g33.Weapons.Give(WeaponHash.SpecialCarbine, 9999, true, false);
                // This native call, with the ped first and the value 40 second, is applied to g12
                // through g33, 22 peds in total. g1–g11, the peds between Z -59.1 and -60.7, are
                // left out.
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g12, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g13, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g14, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g15, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g16, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g17, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g18, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g19, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g20, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g21, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g22, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g23, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g24, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g25, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g26, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g27, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g28, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g29, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g30, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g31, 40);
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g32, 40);
                // g33 ends this run, so all 22 peds from g12 onward receive the call, while none
                // of g1–g11 do.
                Function.Call((Hash)0x33A8F7F7D5F7F33C, g33, 40);
                // CasinoPedsNeutral is called for every non-null heisttype. By this point every g
                // ped exists, is armed and has its 0.5 blip, and when heisttype is "dumb" the p
                // peds are already animating. It also runs before the "FALSE" handling below marks
                // the g peds as no longer needed.
                CasinoPedsNeutral();
                // Only the exact string "FALSE" reaches this block. MarkAsNoLongerNeeded hands
                // each g ped back to the game, which may then remove it, for example once the
                // player has moved away. The fields still hold their Ped objects either way.
                if (heisttype == "FALSE")
                {
                    // All 33 g peds are released in turn. No p ped is released here, because this
                    // path runs only for "FALSE" and the p peds are created only for "dumb".
                    g1.MarkAsNoLongerNeeded();
                    g2.MarkAsNoLongerNeeded();
                    g3.MarkAsNoLongerNeeded();
                    g4.MarkAsNoLongerNeeded();
                    g5.MarkAsNoLongerNeeded();
                    g6.MarkAsNoLongerNeeded();
                    g7.MarkAsNoLongerNeeded();
                    g8.MarkAsNoLongerNeeded();
                    g9.MarkAsNoLongerNeeded();
                    g10.MarkAsNoLongerNeeded();
                    g11.MarkAsNoLongerNeeded();
                    g12.MarkAsNoLongerNeeded();
                    g13.MarkAsNoLongerNeeded();
                    g14.MarkAsNoLongerNeeded();
                    g15.MarkAsNoLongerNeeded();
                    g16.MarkAsNoLongerNeeded();
                    g17.MarkAsNoLongerNeeded();
                    g18.MarkAsNoLongerNeeded();
                    g19.MarkAsNoLongerNeeded();
                    g20.MarkAsNoLongerNeeded();
                    g21.MarkAsNoLongerNeeded();
                    g22.MarkAsNoLongerNeeded();
                    g23.MarkAsNoLongerNeeded();
                    g24.MarkAsNoLongerNeeded();
                    g25.MarkAsNoLongerNeeded();
                    g26.MarkAsNoLongerNeeded();
                    g27.MarkAsNoLongerNeeded();
                    g28.MarkAsNoLongerNeeded();
                    g29.MarkAsNoLongerNeeded();
                    g30.MarkAsNoLongerNeeded();
                    g31.MarkAsNoLongerNeeded();
                    g32.MarkAsNoLongerNeeded();
                    g33.MarkAsNoLongerNeeded();
                    // After all 33 peds have been released, a native is called for each with its
                    // raw Handle and true. The call takes Handle rather than the Ped object.
                    Function.Call((Hash)0xD30C50DF888D58B5, g1.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g2.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g3.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g4.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g5.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g6.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g7.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g8.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g9.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g10.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g11.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g12.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g13.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g14.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g15.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g16.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g17.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g18.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g19.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g20.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g21.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g22.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g23.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g24.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g25.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g26.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g27.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g28.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g29.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g30.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g31.Handle, true);
                    Function.Call((Hash)0xD30C50DF888D58B5, g32.Handle, true);
                    // The release and these native calls sit in one block and the blips in the
                    // next. Both blocks test the same condition, so for "FALSE" they run back to
                    // back in this order.
                    Function.Call((Hash)0xD30C50DF888D58B5, g33.Handle, true);
                }
                // This block runs only for "FALSE" and comes after the release above, so these
                // blips are attached to peds already marked as no longer needed. Each gets a red,
                // short-range blip at scale 0.7, larger than the 0.5 in the common block, then a
                // native call on the blip's Handle with true.
                if (heisttype == "FALSE")
                {
                    g1.AddBlip();
                    g1.CurrentBlip.Color = BlipColor.Red;
                    g1.CurrentBlip.Scale = 0.7f;
                    g1.CurrentBlip.IsShortRange = true;
                    // The native reads CurrentBlip.Handle, so in each group it has to stay after
                    // AddBlip and the three settings for the same ped.
                    Function.Call((Hash)0x13127EC3665E8EE1, g1.CurrentBlip.Handle, true);
                    g2.AddBlip();
                    g2.CurrentBlip.Color = BlipColor.Red;
                    g2.CurrentBlip.Scale = 0.7f;
                    g2.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g2.CurrentBlip.Handle, true);
                    g3.AddBlip();
                    g3.CurrentBlip.Color = BlipColor.Red;
                    g3.CurrentBlip.Scale = 0.7f;
                    g3.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g3.CurrentBlip.Handle, true);
                    g4.AddBlip();
                    g4.CurrentBlip.Color = BlipColor.Red;
                    g4.CurrentBlip.Scale = 0.7f;
                    g4.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g4.CurrentBlip.Handle, true);
                    g5.AddBlip();
                    g5.CurrentBlip.Color = BlipColor.Red;
                    g5.CurrentBlip.Scale = 0.7f;
                    g5.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g5.CurrentBlip.Handle, true);
                    g6.AddBlip();
                    g6.CurrentBlip.Color = BlipColor.Red;
                    g6.CurrentBlip.Scale = 0.7f;
                    g6.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g6.CurrentBlip.Handle, true);
                    g7.AddBlip();
                    g7.CurrentBlip.Color = BlipColor.Red;
                    g7.CurrentBlip.Scale = 0.7f;
                    g7.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g7.CurrentBlip.Handle, true);
                    g8.AddBlip();
                    g8.CurrentBlip.Color = BlipColor.Red;
                    g8.CurrentBlip.Scale = 0.7f;
                    g8.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g8.CurrentBlip.Handle, true);
                    g9.AddBlip();
                    g9.CurrentBlip.Color = BlipColor.Red;
                    g9.CurrentBlip.Scale = 0.7f;
                    g9.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g9.CurrentBlip.Handle, true);
                    g10.AddBlip();
                    g10.CurrentBlip.Color = BlipColor.Red;
                    g10.CurrentBlip.Scale = 0.7f;
                    g10.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g10.CurrentBlip.Handle, true);
                    g11.AddBlip();
                    g11.CurrentBlip.Color = BlipColor.Red;
                    g11.CurrentBlip.Scale = 0.7f;
                    g11.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g11.CurrentBlip.Handle, true);
                    g12.AddBlip();
                    g12.CurrentBlip.Color = BlipColor.Red;
                    g12.CurrentBlip.Scale = 0.7f;
                    g12.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g12.CurrentBlip.Handle, true);
                    g13.AddBlip();
                    g13.CurrentBlip.Color = BlipColor.Red;
                    g13.CurrentBlip.Scale = 0.7f;
                    g13.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g13.CurrentBlip.Handle, true);
                    g14.AddBlip();
                    g14.CurrentBlip.Color = BlipColor.Red;
                    g14.CurrentBlip.Scale = 0.7f;
                    g14.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g14.CurrentBlip.Handle, true);
                    g15.AddBlip();
                    g15.CurrentBlip.Color = BlipColor.Red;
                    g15.CurrentBlip.Scale = 0.7f;
                    g15.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g15.CurrentBlip.Handle, true);
                    g16.AddBlip();
                    g16.CurrentBlip.Color = BlipColor.Red;
                    g16.CurrentBlip.Scale = 0.7f;
                    g16.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g16.CurrentBlip.Handle, true);
                    g17.AddBlip();
                    g17.CurrentBlip.Color = BlipColor.Red;
                    g17.CurrentBlip.Scale = 0.7f;
                    g17.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g17.CurrentBlip.Handle, true);
                    g18.AddBlip();
                    g18.CurrentBlip.Color = BlipColor.Red;
                    g18.CurrentBlip.Scale = 0.7f;
                    g18.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g18.CurrentBlip.Handle, true);
                    g19.AddBlip();
                    g19.CurrentBlip.Color = BlipColor.Red;
                    g19.CurrentBlip.Scale = 0.7f;
                    g19.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g19.CurrentBlip.Handle, true);
                    g20.AddBlip();
                    g20.CurrentBlip.Color = BlipColor.Red;
                    g20.CurrentBlip.Scale = 0.7f;
                    g20.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g20.CurrentBlip.Handle, true);
                    g21.AddBlip();
                    g21.CurrentBlip.Color = BlipColor.Red;
                    g21.CurrentBlip.Scale = 0.7f;
                    g21.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g21.CurrentBlip.Handle, true);
                    g22.AddBlip();
                    g22.CurrentBlip.Color = BlipColor.Red;
                    g22.CurrentBlip.Scale = 0.7f;
                    g22.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g22.CurrentBlip.Handle, true);
                    g23.AddBlip();
                    g23.CurrentBlip.Color = BlipColor.Red;
                    g23.CurrentBlip.Scale = 0.7f;
                    g23.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g23.CurrentBlip.Handle, true);
                    g24.AddBlip();
                    g24.CurrentBlip.Color = BlipColor.Red;
                    g24.CurrentBlip.Scale = 0.7f;
                    g24.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g24.CurrentBlip.Handle, true);
                    g25.AddBlip();
                    g25.CurrentBlip.Color = BlipColor.Red;
                    g25.CurrentBlip.Scale = 0.7f;
                    g25.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g25.CurrentBlip.Handle, true);
                    g26.AddBlip();
                    g26.CurrentBlip.Color = BlipColor.Red;
                    g26.CurrentBlip.Scale = 0.7f;
                    g26.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g26.CurrentBlip.Handle, true);
                    g27.AddBlip();
                    g27.CurrentBlip.Color = BlipColor.Red;
                    g27.CurrentBlip.Scale = 0.7f;
                    g27.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g27.CurrentBlip.Handle, true);
                    g28.AddBlip();
                    g28.CurrentBlip.Color = BlipColor.Red;
                    g28.CurrentBlip.Scale = 0.7f;
                    g28.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g28.CurrentBlip.Handle, true);
                    g29.AddBlip();
                    g29.CurrentBlip.Color = BlipColor.Red;
                    g29.CurrentBlip.Scale = 0.7f;
                    g29.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g29.CurrentBlip.Handle, true);
                    g30.AddBlip();
                    g30.CurrentBlip.Color = BlipColor.Red;
                    g30.CurrentBlip.Scale = 0.7f;
                    g30.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g30.CurrentBlip.Handle, true);
                    g31.AddBlip();
                    g31.CurrentBlip.Color = BlipColor.Red;
                    g31.CurrentBlip.Scale = 0.7f;
                    g31.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g31.CurrentBlip.Handle, true);
                    g32.AddBlip();
                    g32.CurrentBlip.Color = BlipColor.Red;
                    g32.CurrentBlip.Scale = 0.7f;
                    g32.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g32.CurrentBlip.Handle, true);
                    // g33 gets the same five steps as g1. This list covers all 33 g peds with none
                    // skipped, unlike the list that gets the value 40, which starts at g12.
                    g33.AddBlip();
                    g33.CurrentBlip.Color = BlipColor.Red;
                    g33.CurrentBlip.Scale = 0.7f;
                    g33.CurrentBlip.IsShortRange = true;
                    Function.Call((Hash)0x13127EC3665E8EE1, g33.CurrentBlip.Handle, true);
                }
            }
        }
    }
}
