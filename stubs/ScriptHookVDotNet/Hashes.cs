// Stand-in for the game's model and weapon hash enums (GTA.PedHash, VehicleHash, WeaponHash): each value is the
// game's name hash of the model or weapon, so raw numbers in scripts compare equal to the named members.
namespace GTA
{
    public enum PedHash : uint
    {
        Michael = 225514697u,
        Franklin = 2602752943u,
        Trevor = 2608926626u,
        FreemodeMale01 = 1885233650u,
        FreemodeFemale01 = 2627665880u,
        Armoured01SMM = 2512875213u,
        BallaEast01GMY = 4096714883u,
        BallaOrig01GMY = 588969535u,
        Ballasog01GMY = 599294057u,
        Cletus01GMY = 3865252245u,
        Franklin01SMY = 2182960469u,
        Lost01GFY = 4250220510u,
        Lost01GMY = 1330042375u,
        Lost02GMY = 1032073858u,
        Lost03GMY = 850468060u,
        Phantom01SMY = 2017838437u,
        Stripper01SFY = 1381498905u,
        Stripper02SFY = 1846523796u,
        StripperLite = 1544875514u
    }
    public enum VehicleHash : uint
    {
        Baller2 = 142944341u,
        Benson = 2053223216u,
        Burrito3 = 2551651283u,
        Buzzard2 = 745926877u,
        Dinghy = 1033245328u,
        Dodo = 3393804037u,
        GBurrito2 = 296357396u,
        Insurgent = 2434067162u,
        Lazer = 3013282534u,
        Mule3 = 2242229361u,
        PBus = 2287941233u,
        Phantom = 2157618379u,
        Stockade = 1747439474u,
        Tanker2 = 1956216962u
    }
    public enum WeaponHash : uint
    {
        Unarmed = 2725352035u,
        AssaultRifle = 3220176749u,
        AssaultRifleMk2 = 961495388u,
        AssaultSMG = 4024951519u,
        AssaultShotgun = 3800352039u,
        CarbineRifleMk2 = 4208062921u,
        CombatMGMk2 = 3686625920u,
        CombatPistol = 1593441988u,
        CompactRifle = 1649403952u,
        HeavyPistol = 3523564046u,
        HeavyShotgun = 984333226u,
        MachinePistol = 3675956304u,
        MarksmanRifleMk2 = 1785463520u,
        MicroSMG = 324215364u,
        Pistol = 453432689u,
        Pistol50 = 2578377531u,
        PistolMk2 = 3219281620u,
        PumpShotgun = 487013001u,
        PumpShotgunMk2 = 1432025498u,
        RevolverMk2 = 3415619887u,
        SNSPistolMk2 = 2285322324u,
        SpecialCarbine = 3231910285u,
        StickyBomb = 741814745u,
        AssaultrifleMk2 = AssaultRifleMk2
    }
}
