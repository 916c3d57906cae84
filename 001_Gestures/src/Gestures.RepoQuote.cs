/*
 * Prices the vehicle the player's character is in by calling a series of game natives through
 * Function.Call and adding or subtracting fixed amounts depending on what each returns. GetQuote
 * zeroes the quote field, applies every adjustment in order, then lifts low totals to a floor that
 * depends on the LandingGearStateHash reading. Each test calls its native again rather than
 * reusing an earlier reading, so related checks may see slightly different values. Nothing is
 * returned; the total is left in quote.
 */
using GTA;
using GTA.Native;
using System.Windows.Forms;
using GTA.Math;

namespace Gestures
{
    public partial class Gestures : Script
    {
        /// <summary>
        /// Each constant names a native that is called below with the current vehicle as its only
        /// argument. The negative literals are wrapped in unchecked because Hash has an unsigned
        /// underlying type, and converting a negative constant would otherwise be a compile-time
        /// overflow error.
        /// </summary>
        private const Hash PedDrivenByPlayerHash = (Hash)7461228425533296619L;
        private const Hash EntitySpeedHash = unchecked((Hash)(-8135826893941397973L));
        private const Hash BodyHealthHash = unchecked((Hash)(-4297239183620527432L));
        private const Hash DecorIntHash = (Hash)3150587921134411402L;
        private const Hash ExtraTurnedOnHash = (Hash)1285886149750401519L;
        private const Hash SuspensionHeightHash = unchecked((Hash)(-858003554332316349L));
        private const Hash FuelLevelHash = unchecked((Hash)(-5945167140126353468L));
        private const Hash OilLevelHash = unchecked((Hash)(-6831121348982125136L));
        private const Hash HandbrakeHash = (Hash)6760849226395965358L;
        private const Hash EntityHealthHash = unchecked((Hash)(-286665422644360142L));
        private const Hash LandingGearStateHash = unchecked((Hash)(-5481694405315905828L));
        private const Hash OnAllWheelsHash = unchecked((Hash)(-5507252750051666468L));
        private const Hash NumberOfWheelsHash = (Hash)2973386714919209570L;
        private const Hash EngineHealthHash = unchecked((Hash)(-976977109682221294L));

        //Получение квотасумы
        /// <summary>
        /// Recomputes the price of the player's current vehicle from scratch on every call and
        /// leaves it in quote.
        /// </summary>
        public void GetQuote()
        {
            // Starting from zero keeps the total from building on the result of an earlier call.
            quote = 0;
            if (!Function.Call<bool>(PedDrivenByPlayerHash, Game.Player.Character.CurrentVehicle)) quote += 3000;
            // A speed of exactly 7 matches neither this test nor the next, so it leaves the total
            // unchanged.
            if (Function.Call<float>(EntitySpeedHash, Game.Player.Character.CurrentVehicle) < 7) quote += 3000; // Скорость меньше 7 м.с
            if (Function.Call<float>(EntitySpeedHash, Game.Player.Character.CurrentVehicle) > 7) quote -= 3000; // Скорость больше 7 м.с
            // Body bands: above 800 adds 5000, between 500 and 800 subtracts 3000, and below 500
            // subtracts 10000. A reading of exactly 800 or 500 falls in no band.
            if (Function.Call<float>(BodyHealthHash, Game.Player.Character.CurrentVehicle) > 800) quote += 5000; // ТС без повреждений
            if (Function.Call<float>(BodyHealthHash, Game.Player.Character.CurrentVehicle) < 800 && Function.Call<float>(BodyHealthHash, Game.Player.Character.CurrentVehicle) > 500) quote -= 3000; // ТС сильно повреждено
            if (Function.Call<float>(BodyHealthHash, Game.Player.Character.CurrentVehicle) < 500) quote -= 10000; // ТС в хламе
            // Any reading of -1 or lower adds nothing here.
            if (Function.Call<int>(DecorIntHash, Game.Player.Character.CurrentVehicle) > -1) quote += 8000; // У ТС есть декоратор
            // This test and the next are opposites, so exactly one applies, and the two outcomes
            // differ by 4500.
            if (Function.Call<bool>(ExtraTurnedOnHash, Game.Player.Character.CurrentVehicle)) quote += 2000;
            if (!Function.Call<bool>(ExtraTurnedOnHash, Game.Player.Character.CurrentVehicle)) quote -= 2500;
            // Heights above 120 add 25000, heights strictly between 100 and 120 add 10000, and
            // heights below 80 add 1000. Heights from 80 to 100, and exactly 120, add nothing.
            if (Function.Call<float>(SuspensionHeightHash, Game.Player.Character.CurrentVehicle) > 120) quote += 25000;
            if (Function.Call<float>(SuspensionHeightHash, Game.Player.Character.CurrentVehicle) > 80 && Function.Call<float>(SuspensionHeightHash, Game.Player.Character.CurrentVehicle) > 100 && Function.Call<float>(SuspensionHeightHash, Game.Player.Character.CurrentVehicle) < 120) quote += 10000;
            if (Function.Call<float>(SuspensionHeightHash, Game.Player.Character.CurrentVehicle) < 80) quote += 1000;
            // Fuel readings are compared as fractions: between 0.3 and 0.7 adds 1000, above 0.7
            // adds 10000, and exactly 0.7 or 0.3 or lower adds nothing.
            if (Function.Call<float>(FuelLevelHash, Game.Player.Character.CurrentVehicle) > 0.3 && Function.Call<float>(FuelLevelHash, Game.Player.Character.CurrentVehicle) < 0.7) quote += 1000;
            if (Function.Call<float>(FuelLevelHash, Game.Player.Character.CurrentVehicle) > 0.7) quote += 10000;
            if (Function.Call<float>(OilLevelHash, Game.Player.Character.CurrentVehicle) > 2.3) quote += 9000;
            if (Function.Call<float>(HandbrakeHash, Game.Player.Character.CurrentVehicle) > 0.3) quote += 8000;
            if (Function.Call<int>(EntityHealthHash, Game.Player.Character.CurrentVehicle) > 0) quote += 8000; // Хп не 0 
            // States 0 to 6 each map to one fixed amount. Only state 6 lowers the total, and it
            // lowers it sharply, by 20000. Any other state adds nothing.
            if (Function.Call<int>(LandingGearStateHash, Game.Player.Character.CurrentVehicle) == 0) quote += 3000;
            if (Function.Call<int>(LandingGearStateHash, Game.Player.Character.CurrentVehicle) == 1) quote += 1000;
            if (Function.Call<int>(LandingGearStateHash, Game.Player.Character.CurrentVehicle) == 2) quote += 1500;
            if (Function.Call<int>(LandingGearStateHash, Game.Player.Character.CurrentVehicle) == 3) quote += 700;
            if (Function.Call<int>(LandingGearStateHash, Game.Player.Character.CurrentVehicle) == 4) quote += 500;
            if (Function.Call<int>(LandingGearStateHash, Game.Player.Character.CurrentVehicle) == 5) quote += 3000;
            if (Function.Call<int>(LandingGearStateHash, Game.Player.Character.CurrentVehicle) == 6) quote -= 20000;
            if (Function.Call<bool>(OnAllWheelsHash, Game.Player.Character.CurrentVehicle)) quote += 3500;
            // Wheel counts 0 to 9 and 12 each have their own amount. Counts 10, 11 and anything
            // above 12 leave the total unchanged. For example, 4 wheels subtracts 1000 and 6
            // wheels adds 5700.
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 0) quote -= 4000;
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 1) quote -= 3500;
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 2) quote -= 5000;
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 3) quote -= 3000;
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 4) quote -= 1000;
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 5) quote += 4500;
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 6) quote += 5700;
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 7) quote += 7800;
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 8) quote -= 6000;
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 9) quote -= 1500;
            if (Function.Call<int>(NumberOfWheelsHash, Game.Player.Character.CurrentVehicle) == 12) quote -= 4300;
            // Engine bands: above 900 adds 3500, then 600 to 900 subtracts 5000, 300 to 600
            // subtracts 10000, and 50 to 300 subtracts 20000. Readings of 50 or below, and the
            // exact boundaries, add nothing.
            if (Function.Call<float>(EngineHealthHash, Game.Player.Character.CurrentVehicle) > 900) quote += 3500;
            if (Function.Call<float>(EngineHealthHash, Game.Player.Character.CurrentVehicle) < 900 && Function.Call<float>(EngineHealthHash, Game.Player.Character.CurrentVehicle) > 600) quote -= 5000;
            if (Function.Call<float>(EngineHealthHash, Game.Player.Character.CurrentVehicle) < 600 && Function.Call<float>(EngineHealthHash, Game.Player.Character.CurrentVehicle) > 300) quote -= 10000;
            if (Function.Call<float>(EngineHealthHash, Game.Player.Character.CurrentVehicle) < 300 && Function.Call<float>(EngineHealthHash, Game.Player.Character.CurrentVehicle) > 50) quote -= 20000;
            if (quote < 1000 && Function.Call<int>(LandingGearStateHash, Game.Player.Character.CurrentVehicle) != 6) quote = 3000;
            if (quote < 500 && Function.Call<int>(LandingGearStateHash, Game.Player.Character.CurrentVehicle) == 6) quote = 750;
            if (quote < 500 && Function.Call<int>(LandingGearStateHash, Game.Player.Character.CurrentVehicle) == 8) quote = 2500;
        }
    }
}
