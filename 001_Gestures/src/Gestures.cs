/*
 * Builds an in-game mod menu for a ScriptHookVDotNet script and holds the state that its jobs,
 * heists and player options work on. The constructor resets counters and the shared Globals
 * coordinates, registers OnTick to run every frame, builds five NativeUI menus in one MenuPool,
 * sends every menu's selections to the single onMainMenuItemSelect handler, and finally calls
 * VehicleController. Most fields are mission state: peds, vehicles, props, blips, pickups, timers
 * and flags, all starting at their defaults until a mission assigns them. Small helpers show help
 * text, block until an animation dictionary loads, pick weighted random job numbers and give the
 * player a bag outfit for certain character models.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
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
        /// Pool that groups the timer bars so they can be drawn together; the bar fields below are
        /// added to it.
        /// </summary>
        private TimerBarPool myPool = new TimerBarPool();
        private BarTimerBar myBar;
        private TextTimerBar myTextBar;

        /// <summary>
        /// The pool must hold every UIMenu so that one call per frame can process input for all of
        /// them and draw whichever one is open.
        /// </summary>
        MenuPool modMenuPool;
        UIMenu mainMenu;
        UIMenu jobmenu;
        UIMenu carmenu;
        UIMenu remotecarmenu;
        UIMenu heistsubmenu;
        UIMenu playermenu;

        /// <summary>
        /// Menu entries are kept as fields so the shared select handler can tell which entry was
        /// chosen by comparing references.
        /// </summary>
        UIMenuItem repairvehicle;
        UIMenuItem begin;
        UIMenuItem rebreather;
        UIMenuItem playermenubutton;  
        UIMenuItem heal;
        UIMenuItem armour;
        UIMenuItem wanted;
        UIMenuItem startheist;
        UIMenuItem humane;
        UIMenuItem aircraft;
        UIMenuItem tugboat;
        UIMenuItem prisonbus;
        UIMenuItem vehicletakedowns;
        UIMenuItem ganghideout;
        UIMenuItem gangmeetups;
        UIMenuItem yacht;
        UIMenuItem kys;
        UIMenuItem Simeon;
        UIMenuItem Distraction;
        UIMenuItem Target;
        UIMenuItem Vehicle;
        UIMenuItem Stockade;
        UIMenuItem addbag;
        UIMenuItem Noose;
        UIMenuItem Bikes;
        UIMenuItem Bicycle;
        UIMenuItem Quick;
        UIMenuItem briefcase;
        UIMenuItem mask;
        UIMenuItem retrieval;
        UIMenuItem Gerald;
        UIMenuItem Bikers;
        UIMenuItem Weed;
        UIMenuItem Meth;
        UIMenuItem Funding;
        UIMenuItem Diamond;
        UIMenuItem GangWar;
        Blip tblip;
        Blip cblip;
        /// <summary>
        /// Field initializers run once, when the script object is constructed. This distance check
        /// reflects that moment only, unless other code reassigns it; the death flag is read live.
        /// </summary>
        bool droplocation = Game.Player.Character.Position.DistanceTo(new Vector3(969f, -1471f, 30f)) < 20f;
        bool died => Game.Player.IsDead;

        /// <summary>
        /// Toggle flags for the vision and EMP options; like every bool field without an
        /// initializer, they start false.
        /// </summary>
        bool nightenabled;
        bool empenabled;
        bool black;
        bool black2;
        bool black3;

        /// <summary>
        /// Both are read once, when the script object is constructed, so they hold the player and
        /// the character of that moment. The death flag above is read again on each access.
        /// </summary>
        Player player = Game.Player;
        Ped playerPed = Game.Player.Character;

        /// <summary>
        /// One Random shared by GetRandomJob and GetRandomTakedown, so successive picks come from a
        /// single sequence.
        /// </summary>
        Random rand = new Random();

        /// <summary>
        /// Text choices that start null until a mission or menu selection sets them.
        /// </summary>
        string cargochoice;
        string pedchoice;

        float x;
        float y;
        float z;
        float h;
        int quote;

        /// <summary>
        /// Public sound id fields, left at 0 until assigned.
        /// </summary>
        public int Alarm_Sound;
        public int Alarm_Sound2;

        int time;
        int minutes;
        int hairid;
        int pedHandle;

        /// <summary>
        /// Handles for the three story characters; they stay null until a mission spawns or finds
        /// them.
        /// </summary>
        Ped Franklin;
        Ped Michael;
        Ped Trevor;

        /// <summary>
        /// Per-script progress counter, reset to 0 in the constructor next to the shared
        /// Globals.progress.
        /// </summary>
        int progress;

        Pickup pickup;
        Pickup pickup2;
        Pickup pickup3;

        Ped g1;
        Ped g2;
        Ped g3;
        Ped g4;
        Ped g5;
        Ped g6;
        Ped g7;
        Ped g8;
        Ped g9;
        Ped g10;
        Ped g11;
        Ped g12;
        Ped g13;
        Ped g14;
        Ped g15;
        Ped g16;
        Ped g17;
        Ped g18;
        Ped g19;
        Ped g20;
        Ped g21;
        Ped g22;
        Ped g23;
        Ped g24;
        Ped g25;
        Ped g26;
        Ped g27;
        Ped g28;
        Ped g29;
        Ped g30;

        Blip pickupblip;
        Blip pickupblip2;
        Blip pickupblip3;

        int Value;

        Vehicle Van;
        Vehicle Trailer;
        Vehicle Convoy;

        /// <summary>
        /// Scene state: a flag plus index and id values used while a synchronised scene is set up
        /// and played.
        /// </summary>
        bool sceneactive;
        int sceneindex;

        Prop Bag;
        Prop Drill;
        int sceneid;

        Ped cutscene1;
        Ped cutscene2;
        Ped cutscene3;
        Ped cutscene4;

        Ped p1;
        Ped p2;
        Ped p3;
        Ped p4;
        Ped p5;
        Ped p6;
        Ped p7;
        Ped p8;
        Ped p9;
        Ped p10;
        Ped p11;
        Ped p12;
        Ped p13;
        Ped p14;
        Ped p15;
        Ped p16;
        Ped p17;
        Ped p18;
        Ped p19;
        Ped p20;
        Ped p21;
        Ped p22;
        Ped p23;
        Ped p24;


        /// <summary>
        /// Timing counters; timenote is set to 0 explicitly and the others start at 0 by default.
        /// </summary>
        float Intimidation;
        int timenote = 0;
        int timenote2;
        int waiting;

        Pickup cashcase;

        int guard;

        Vehicle pbus;
        Blip tblip2;

        bool alarmsounding;

        bool thermalenabled;

        string VaultApproach;
        string Suits;

        GTA.Model playermodel;

        Vehicle Van5;
        int Wave;

        int D0;
        int D1;
        int D2;
        int D3;
        int D4;
        int D5;
        int D6;
        int D7;
        int D8;
        int D9;
        int D10;
        int D11;

        int T0;
        int T1;
        int T2;
        int T3;
        int T4;
        int T5;
        int T6;
        int T7;
        int T8;
        int T9;
        int T10;
        int T11;
        int propindex;

        /// <summary>
        /// Starts null; code that uses it must create the list before adding peds to it.
        /// </summary>
        List<Ped> target;

        /// <summary>
        /// Three parallel sets of thirteen ints, suffixed 0 to 12, all starting at 0, so index n in
        /// one set lines up with index n in the other two.
        /// </summary>
        int outfitdraw0 = 0;
        int outfitdraw1 = 0;
        int outfitdraw2 = 0;
        int outfitdraw3 = 0;
        int outfitdraw4 = 0;
        int outfitdraw5 = 0;
        int outfitdraw6 = 0;
        int outfitdraw7 = 0;
        int outfitdraw8 = 0;
        int outfitdraw9 = 0;
        int outfitdraw10 = 0;
        int outfitdraw11 = 0;
        int outfitdraw12 = 0;
        int outfitpal0 = 0;
        int outfitpal1 = 0;
        int outfitpal2 = 0;
        int outfitpal3 = 0;
        int outfitpal4 = 0;
        int outfitpal5 = 0;
        int outfitpal6 = 0;
        int outfitpal7 = 0;
        int outfitpal8 = 0;
        int outfitpal9 = 0;
        int outfitpal10 = 0;
        int outfitpal11 = 0;
        int outfitpal12 = 0;
        int outfittext0 = 0;
        int outfittext1 = 0;
        int outfittext2 = 0;
        int outfittext3 = 0;
        int outfittext4 = 0;
        int outfittext5 = 0;
        int outfittext6 = 0;
        int outfittext7 = 0;
        int outfittext8 = 0;
        int outfittext9 = 0;
        int outfittext10 = 0;
        int outfittext11 = 0;
        int outfittext12 = 0;

        // List to cleanup at the end of a Prepbag computer hack
        private List<Entity> _cleanupBag;

        /// <summary>
        /// Fixed PosInfo values, each built from four floats when the script object is constructed.
        /// </summary>
        PosInfo _cashGrabPos1 = new PosInfo(2515.469f, -234.7643f, -71.27f, -120.0f);
        PosInfo _cashGrabPos2 = new PosInfo(2515.483f, -242.2543f, -71.26f, -55.0f);
        PosInfo _cashGrabTablePos1 = new PosInfo(2519.955f, -238.6517f, -70.8373f, 289.0f);
        PosInfo _cashGrabTablePos2 = new PosInfo(2520.287f, -239.4179f, -70.8373f, 39.99994f);
        PosInfo _cashGrabTablePos3 = new PosInfo(2519.724f, -287.6667f, -58.72315f, 88.99953f);
        PosInfo _goldGrabTablePos1 = new PosInfo(2515.922f, -244.7901f, -70.73711f, 139.9992f);
        PosInfo _goldGrabTablePos2 = new PosInfo(2490.078f, -250.3497f, -55.32378f, 179.999f);

        PosInfo _hackInfo = new PosInfo(2006.403f, 2934.783f, -84.37f, 1.000583f);

        /// <summary>
        /// Props spawned for the vault loot tables, trays and thermite; each stays null until
        /// spawned.
        /// </summary>
        Prop _cashGrabTray1;
        Prop _cashGrabTray2;
        Prop _goldGrabTray1;
        Prop _goldGrabTable1;
        Prop _goldGrabTable2;
        Prop _cashGrabTable1;
        Prop _cashGrabTable2;
        Prop _cashGrabTable3;
        Prop _cokeGrabTable1;
        Prop _thermiteProp;
        Prop _bagProp;

        /// <summary>
        /// Sound ids and the robbed-cart counter; cartsrobbed starts at 0 and is meant to rise as
        /// carts are looted.
        /// </summary>
        int _alarmSoundid;
        int _soundid;
        int cartsrobbed = 0;
        /// <summary>
        /// Four card flags, all false at start.
        /// </summary>
        bool card1;
        bool card2;
        bool card3;
        bool card4;
        /// <summary>
        /// Thermite state: a scene id, two started flags and an effect handle, all at their
        /// defaults until a charge is placed.
        /// </summary>
        int _thermiteSceneId;
        bool _thermiteStarted;
        bool _hasThermiteSceneStarted;
        int _thermalFxHandle;
        PosInfo _currentThermalPos;
        PosInfo _thermalCharge1Pos = new PosInfo(2505.025f, -237.6196f, -70.40477f, 263.0f);

        /// <summary>
        /// Loot counters start at 0: the charge start marker, the running take, and the time of the
        /// last grab, used with _isGrabbingMoney.
        /// </summary>
        int _thermalChargeStart = 0;
        int _take = 0;
        bool _isGrabbingMoney;
        int _lastMoneyGrab;

        /// <summary>
        /// Choices recorded as text; both stay null until a heist is configured.
        /// </summary>
        string keypadaccess;
        string heisttype;

        // Room 1
        Prop emp1;
        Prop emp2;
        Prop emp3;

        Vehicle Van2;
        Pickup cashcase2;
        Vehicle Van3;
        Vehicle Van4;
        Pickup cashcase3;
        Blip tblip3;
        //Room 2 
        Prop cctv1;
        Prop cctv2;
        Blip tblip4;
        Blip tblip5;
        Ped g31;
        Ped g32;
        Ped g33;

        /// <summary>
        /// Thirteen camera props, suffixed 100 to 112.
        /// </summary>
        Prop cctv100;
        Prop cctv101;
        Prop cctv102;
        Prop cctv103;
        Prop cctv104;
        Prop cctv105;
        Prop cctv106;
        Prop cctv107;
        Prop cctv108;
        Prop cctv109;
        Prop cctv110;
        Prop cctv111;
        Prop cctv112;
        //Room 3 
        bool doorlock1;
        bool doorlock2;
        bool doorlock3;
        bool doorlock4;
        bool doorlock5;
        bool doorlock6;
        bool doorlock7;
        bool doorlock8;
        bool doorlock9;
        Prop keypad1;
        Prop keypad2;
        Prop keypad3;
        Prop keypad4;
        Prop keypad5;
        Prop keypad6;
        Prop keypad7;
        Prop keypad8;
        Prop keypad9;
        Prop keypad10;
        //Room 4
        Prop _card;
        bool black4;
        bool black5;
        bool black6;
        /// <summary>
        /// Four vault props, null until spawned.
        /// </summary>
        Prop vaultprop1;
        Prop vaultprop2;
        Prop vaultprop3;
        Prop vaultprop4;

        /// <summary>
        /// List and checkbox items are created as field initializers, so they already exist when
        /// the constructor adds them to menus. Each list starts at index 0, which is EMP here.
        /// </summary>
        NativeUI.UIMenuListItem casinoaccess = new NativeUI.UIMenuListItem("Casino Approach", new List<dynamic> { "EMP", "Gruppe Sechs", "Explosives", "Main Entrance" }, 0);
        /// <summary>
        /// Index 0, Hacking Device, is the default vault option; the description set in the
        /// constructor notes that the Gruppe Sechs approach does not need one.
        /// </summary>
        NativeUI.UIMenuListItem vaultaccess = new NativeUI.UIMenuListItem("Vault Access", new List<dynamic> { "Hacking Device", "Thermal Charges", "Drill" }, 0);
        NativeUI.UIMenuListItem casinosuits = new NativeUI.UIMenuListItem("Suits", new List<dynamic> { "Boiler Suits", "Infiltration Suits" }, 0);
        /// <summary>
        /// Checkboxes start unchecked, which matches the false starting values of the related flag
        /// fields.
        /// </summary>
        NativeUI.UIMenuCheckboxItem passive = new NativeUI.UIMenuCheckboxItem("Passive Mode", false);
        NativeUI.UIMenuCheckboxItem night = new NativeUI.UIMenuCheckboxItem("Night Vision", false);
        NativeUI.UIMenuCheckboxItem thermal = new NativeUI.UIMenuCheckboxItem("Thermal Vision", false);
        NativeUI.UIMenuCheckboxItem emp = new NativeUI.UIMenuCheckboxItem("EMP", false);
        /// <summary>
        /// The gesture list has 24 entries; the entry at index 0 is selected at start.
        /// </summary>
        NativeUI.UIMenuListItem gest = new NativeUI.UIMenuListItem("Gestures", new List<dynamic> { "Finger", "Air Shagging", "Facepalm", "Air Guitar", "Air Synth", "Blow Kiss", "Chicken Taunt", "Find The Fish", "Freakout", "Jazz Hands", "Peace", "Slow Clap", "Thumbs Up", "Wank", "Bro Love", "Smoke", "Salute", "Shush", "Dock", "No Way", "Raining Cash", "The Bird", "V Sign", "Shush" }, 0);
        NativeUI.UIMenuListItem express = new NativeUI.UIMenuListItem("Facial Expression", new List<dynamic> { "Normal", "Angry", "Happy", "Injured", "Stressed", "Smug", "Sulk", "Sleeping", "Drunk" }, 0);
        /// <summary>
        /// Eight door options: index 0 means none and index 7 means all, with the individual doors
        /// and panels in between.
        /// </summary>
        NativeUI.UIMenuListItem doors = new NativeUI.UIMenuListItem("Vehicle Doors", new List<dynamic> { "None", "Front Left", "Front Right", "Rear Left", "Rear Right", "Trunk", "Hood", "All" }, 0);
        /// <summary>
        /// Neon puts Off at index 0, while Engine, Headlights and Radio put On at index 0. Code
        /// that reads these indexes has to follow each list's own order.
        /// </summary>
        NativeUI.UIMenuListItem Neon = new NativeUI.UIMenuListItem("Neon Lights", new List<dynamic> { "Off", "On" }, 0);
        NativeUI.UIMenuListItem Engine = new NativeUI.UIMenuListItem("Engine", new List<dynamic> { "On", "Off" }, 0);
        NativeUI.UIMenuListItem headlights = new NativeUI.UIMenuListItem("Headlights", new List<dynamic> { "On", "Off" }, 0);
        NativeUI.UIMenuListItem radio = new NativeUI.UIMenuListItem("Radio", new List<dynamic> { "On", "Off" }, 0);

        /// <summary>
        /// Shows the message in the top-left help box. The text is added as a literal string
        /// component, not looked up as a game text label.
        /// </summary>
        public void DisplayHelpText(string message)
        {
            // Begin, add component and end have to run in this order as one text command; if the
            // add step is left out, the box shows no message.
            Function.Call(Hash.BEGIN_TEXT_COMMAND_DISPLAY_HELP, "STRING");
            Function.Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, message);
            Function.Call(Hash.END_TEXT_COMMAND_DISPLAY_HELP, 0, 0, 1, -1);
        }

        /// <summary>
        /// Maps a uniform value in [0, 1) onto [minValue, maxValue); the result can equal minValue
        /// but never reaches maxValue.
        /// </summary>
        private static double RandomNumberBetween(double minValue, double maxValue)
        {
            var next = new Random();

            var vDouble = next.NextDouble();

            // For example, with minValue 10, maxValue 20 and a draw of 0.25, the result is 10 +
            // 0.25 × 10 = 12.5.
            return minValue + (vDouble * (maxValue - minValue));
        }
        /// <summary>
        /// Sets starting state, wires the per-frame tick and builds the menus. Menu items appear in
        /// the order they are added.
        /// </summary>
        public Gestures()
        {
            // Caps the wanted level at five stars until other code changes it.
            Game.MaxWantedLevel = 5;
            // propindex starts at -1 while the other counters and coordinates start at 0.
            propindex = -1;
            progress = 0;
            x = 0;
            y = 0;
            z = 0;
            // Resets the shared Globals coordinates and progress as well, so values left from an
            // earlier run of the script are cleared.
            Globals.xpos = 0;
            Globals.ypos = 0;
            Globals.zpos = 0;

            // OnTick then runs once per game frame for as long as the script is loaded.
            Tick += OnTick;

            Globals.progress = 0;
            black2 = false;
            black = false;
            black3 = false;

            myPool.Add(myTextBar);

            // Each UIMenu is created and then added straight to the pool; a menu left out of the
            // pool would never be processed or drawn.
            modMenuPool = new MenuPool();
            playermenu = new UIMenu("Player Options", "Select an option", new System.Drawing.Point(0, 0));
            modMenuPool.Add(playermenu);
            mainMenu = new UIMenu("Options", "Select an option", new System.Drawing.Point(0, 0));
            modMenuPool.Add(mainMenu);
            jobmenu = new UIMenu("Jobs", "Select an option", new System.Drawing.Point(0, 0));
            modMenuPool.Add(jobmenu);
            carmenu = new UIMenu("Vehicle", "Select an option", new System.Drawing.Point(0, 0));
            modMenuPool.Add(carmenu);
            // The price shown in the label and description is plain text; the amount charged is
            // whatever the select handler takes.
            repairvehicle = new UIMenuItem("Repair Vehicle - $15,000");
            carmenu.AddItem(repairvehicle);
            repairvehicle.Description = "Repair your current vehicle for $15,000.";
            // The heist setup menu holds the three approach lists followed by the Start Heist
            // entry, so Start Heist is last.
            heistsubmenu = new UIMenu("Heist Setup", "Select your approach", new System.Drawing.Point(0, 0));
            modMenuPool.Add(heistsubmenu);
            heistsubmenu.AddItem(casinoaccess);
            heistsubmenu.AddItem(vaultaccess);
            heistsubmenu.AddItem(casinosuits);
            begin = new UIMenuItem("Start Heist");
            heistsubmenu.AddItem(begin);
            begin.Description = "Begin the heist preperations and finale";
            casinoaccess.Description = "Plant an Emp and knock out the casino's power, disguise yourself as a Gruppe Sechs driver, blow through the basement wall with explosives or go all guns blazing through the main entrance.";
            vaultaccess.Description = "Plant a virus at the government facility, use thermal charges or a drill to get through the vault. (Not required for Gruppe Sechs approach.)";
            carmenu.AddItem(doors);
            doors.Description = "Open/close your vehicles doors.";
            carmenu.AddItem(Engine);
            Engine.Description = "Toggle your vehicle's engine on/off.";
            carmenu.AddItem(Neon);
            Neon.Description = "Toggle your vehicle's neons on/off.";
            carmenu.AddItem(headlights);
            headlights.Description = "Toggle your vehicle's headlights on/off.";
            carmenu.AddItem(radio);
            radio.Description = "Toggle your vehicle's radio on/off.";
            // Jobs are listed in the order added, with Random Job added last so it ends up at the
            // bottom of the list.
            Simeon = new UIMenuItem("Simeon: Car Repossessions");
            jobmenu.AddItem(Simeon);
            Simeon.Description = "You owe me a favor, remember? Good news — you help me with some profitable repo work, we call it even.";
            Bikes = new UIMenuItem("Simeon: Bike Repossessions");
            jobmenu.AddItem(Bikes);
            Bikes.Description = "You owe me a favor, remember? Good news — you help me with some profitable repo work, we call it even.";
            Bicycle = new UIMenuItem("Mr Spoke: Bicycle Repossessions");
            jobmenu.AddItem(Bicycle);
            Bicycle.Description = "Some little shits have been stealing bicycles from my rental place. Steal them back and deliver them to me.";
            briefcase = new UIMenuItem("Lester: High Priority Case");
            jobmenu.AddItem(briefcase);
            briefcase.Description = "I need another favor. Some documents are about to change hands that would be very useful for me. Security system plans - seems we both have eyes on the same prize.";
            Distraction = new UIMenuItem("Lester: Distract Cops");
            jobmenu.AddItem(Distraction);
            Distraction.Description = "I'm running a service for stick-up crews. It goes like this - you make noise over here, no one notices them making noise over there. If you want the work, I'll tell you where you need to make the cops look. Cause as much trouble as you can, for as long as we need, and you'll get paid.";
            Target = new UIMenuItem("Lester: Assassination");
            jobmenu.AddItem(Target);
            Target.Description = "We'll fix the market in our favor and we'll right a few wrongs while we're at it.";
            Gerald = new UIMenuItem("Gerald: Last Play");
            jobmenu.AddItem(Gerald);
            Gerald.Description = "These about to be hard times. Fiscal turbulence, baby. Got the whole economy set to tank and when it does, its always small businessmen like your man G who get hit the hardest. So heres the business plan. We get ahead of this thing, take out some long-time rivals of mine. They been cooking up the good stuff - but it a nasty business.";
            Noose = new UIMenuItem("Lamar: It's A G Thing");
            jobmenu.AddItem(Noose);
            Noose.Description = "Rescue Gerald from police custody before he's airlifted out of the state.";
            vehicletakedowns = new UIMenuItem("Job: Sabotage");
            jobmenu.AddItem(vehicletakedowns);
            vehicletakedowns.Description = "There's some smugglers transporting product in and out of Los Santos. Sabotage their operation and destroy their vehicles.";
            prisonbus = new UIMenuItem("Job: Free The Prisoners");
            jobmenu.AddItem(prisonbus);
            prisonbus.Description = "Some high paying inmates are being transported to the Prison. Steal the schedule and free them.";
            Bikers = new UIMenuItem("Series A: Bikers");
            jobmenu.AddItem(Bikers);
            Bikers.Description = "Creep into the Lost camp, take out their guards, and bring the van to Ron. It should be loaded with meds.";
            yacht = new UIMenuItem("Series A: Coke");
            jobmenu.AddItem(yacht);
            yacht.Description = "Stick up some frat boy dealers on a yacht off the coast near Del Perro. Come at them from air and sea, then bring their product to Ron.";
            Weed = new UIMenuItem("Series A: Weed");
            jobmenu.AddItem(Weed);
            Weed.Description = "The Ballas have a huge shipment of weed. Steal it and bring it to Ron.";
            Meth = new UIMenuItem("Series A: Meth");
            jobmenu.AddItem(Meth);
            Meth.Description = "Some hillbillies called the O'Neil Brothers, just got a large shipment of meth cooking ingredients. Bring a tanker of that stuff to Chef at the gas station.";
            Funding = new UIMenuItem("Series A: Funding");
            jobmenu.AddItem(Funding);
            Funding.Description = "After all that hard work crowd funding the business, it's time to make some money. Steal the Mule loaded with product.";
            Stockade = new UIMenuItem("Heist: Stockade");
            jobmenu.AddItem(Stockade);
            Stockade.Description = "A series of Stockades have been spotted transporting valueable goods around Los Santos. Blow the doors off and see what's inside.";
            Diamond = new UIMenuItem("Heist: Diamond Casino & Resort");
            jobmenu.AddItem(Diamond);
            Diamond.Description = "Patrons have reported seeing unusual security patrols on the casino floor. This can only mean one thing: there’s a crew getting ready to take the whole thing down.";
            humane = new UIMenuItem("Heist: Humane Labs Raid");
            jobmenu.AddItem(humane);
            humane.Description = "Get into Humane Labs, and get out with their files. After the EMP is triggered, half the team goes in with night vision, the other half holds off reinforcement in the attack chopper. Then the chopper team collects the ground team.";
            aircraft = new UIMenuItem("Heist: Aircraft Carrier");
            jobmenu.AddItem(aircraft);
            aircraft.Description = "Steal the P99 Lazer from the Aircraft Carrier.";
            tugboat = new UIMenuItem("Heist: Tug Boat");
            jobmenu.AddItem(tugboat);
            tugboat.Description = "Steal the drugs from the Tug boat.";
            ganghideout = new UIMenuItem("Job: Gang Hideouts");
            jobmenu.AddItem(ganghideout);
            ganghideout.Description = "Take out the gang members at their hideout.";
            gangmeetups = new UIMenuItem("Job: Gang Meetups");
            jobmenu.AddItem(gangmeetups);
            gangmeetups.Description = "Take out the gang members.";
            retrieval = new UIMenuItem("Heist: Paleto Bay");
            jobmenu.AddItem(retrieval);
            retrieval.Description = "Get the equipment from Paleto Bay and deliver it to the van.";
            Quick = new UIMenuItem("Random Job");
            jobmenu.AddItem(Quick);
            Quick.Description = "Take on one of the jobs at random.";
            // The main menu holds the purchase entries, the Player Options entry, Vehicles, Commit
            // Suicide, the four checkboxes and Jobs & Heists, in that order.
            heal = new UIMenuItem("Purchase Health - $2,500");
            mainMenu.AddItem(heal);
            heal.Description = "Purchase full health for $2,500.";
            armour = new UIMenuItem("Purchase Armor - $5,000");
            mainMenu.AddItem(armour);
            armour.Description = "Purchase full armor for $5,000.";
            wanted = new UIMenuItem("Bribe Authorities - $50,000");
            mainMenu.AddItem(wanted);
            wanted.Description = "Bribe the authorities and lose your wanted level for $50,000.";
            playermenubutton = new UIMenuItem("Player Options");
            mainMenu.AddItem(playermenubutton);
            playermenubutton.Description = "Equip masks, change your gestures and facial expression.";
            mask = new UIMenuItem("Balaclava");
            playermenu.AddItem(mask);
            mask.Description = "Switch between wearing your mask.";
            rebreather = new UIMenuItem("Rebreather");
            playermenu.AddItem(rebreather);
            rebreather.Description = "Switch between wearing a rebreather, used for breathing underwater.";
            addbag = new UIMenuItem("Duffel Bag");
            playermenu.AddItem(addbag);
            addbag.Description = "Switch between wearing a duffel bag.";
            playermenu.AddItem(gest);
            gest.Description = "Change your default gesture.";
            playermenu.AddItem(express);
            express.Description = "Change your default facial expression.";
            Vehicle = new UIMenuItem("Vehicles");
            mainMenu.AddItem(Vehicle);
            Vehicle.Description = "Control your vehicles doors, lights and engine.";
            kys = new UIMenuItem("Commit Suicide");
            mainMenu.AddItem(kys);
            kys.Description = "Take the easy way out.";
            mainMenu.AddItem(passive);
            passive.Description = "Enabling passive mode will disable the use of weapons, fighting, damage and wanted levels.";
            mainMenu.AddItem(night);
            night.Description = "Enabling night vision will give you better vision in the dark.";
            mainMenu.AddItem(thermal);
            thermal.Description = "Enabling thermal vision will help you with spotting enemies in the dark.";
            mainMenu.AddItem(emp);
            emp.Description = "Enabling the EMP will knock out the power around you.";
            // Jobs & Heists gets no description, unlike the other entries.
            startheist = new UIMenuItem("Jobs & Heists");
            mainMenu.AddItem(startheist);
            // All five menus share one handler. NativeUI passes the sender menu, the selected item
            // and its index, so the handler has to tell entries apart by menu and item, not by
            // index alone.
            playermenu.OnItemSelect += onMainMenuItemSelect;
            mainMenu.OnItemSelect += onMainMenuItemSelect;
            jobmenu.OnItemSelect += onMainMenuItemSelect;
            heistsubmenu.OnItemSelect += onMainMenuItemSelect;
            carmenu.OnItemSelect += onMainMenuItemSelect;   
            // Called last, after every menu and item exists.
            VehicleController();
        }


        /// <summary>
        /// Blocks the calling script until the dictionary is loaded. It requests the dictionary
        /// again on each pass and yields so the game can move on to the next frame.
        /// </summary>
        public static string LoadDict(string dict)
        {
            while (!Function.Call<bool>(Hash.HAS_ANIM_DICT_LOADED, dict))
            {
                Function.Call(Hash.REQUEST_ANIM_DICT, dict);
                // Without the yield the loop would stall the game thread, and loading could never
                // finish.
                Script.Yield();
            }
            // Returns the same name it was given, so a call can be written inline where the
            // dictionary name is needed.
            return dict;
        }
        /// <summary>
        /// Weighted pick from an eight-entry pool.
        /// </summary>
        private int GetRandomJob()
        {
            // 1 and 4 each appear once (chance 1/8), while 2 and 3 each appear three times (chance
            // 3/8). rand.Next(8) returns 0 to 7, so every slot can be chosen.
            var pool = new List<int> { 1, 2, 2, 2, 3, 3, 3, 4 };
            return pool[rand.Next(pool.Count)];
        }

        private int GetRandomTakedown()
        {
            // Three slots, each chosen with chance 1/3; 3 is not in the pool, so it is never
            // returned.
            var pool = new List<int> { 1, 2, 4 };
            return pool[rand.Next(pool.Count)];
        }

        /// <summary>
        /// Sets a ped component variation for five specific character models; for any other model
        /// nothing changes.
        /// </summary>
        private void GiveBag()
        {
            // The model is read once, so all five checks compare against the same value.
            var pedModel = Game.Player.Character.Model;
            // Arguments after the ped are component slot, drawable, texture and palette. The first
            // three models get drawable 1 in slot 9.
            if (pedModel == new GTA.Model(-1692214353))
                Function.Call(Hash.SET_PED_COMPONENT_VARIATION, Game.Player.Character, 9, 1, 0, 2);
            if (pedModel == new GTA.Model(225514697))
                Function.Call(Hash.SET_PED_COMPONENT_VARIATION, Game.Player.Character, 9, 1, 0, 2);
            if (pedModel == new GTA.Model(-1686040670))
                Function.Call(Hash.SET_PED_COMPONENT_VARIATION, Game.Player.Character, 9, 1, 0, 2);
            // The last two models get drawable 45 in slot 5 instead, with the same texture 0 and
            // palette 2.
            if (pedModel == new GTA.Model(1885233650))
                Function.Call(Hash.SET_PED_COMPONENT_VARIATION, Game.Player.Character, 5, 45, 0, 2);
            if (pedModel == new GTA.Model(-1667301416))
                Function.Call(Hash.SET_PED_COMPONENT_VARIATION, Game.Player.Character, 5, 45, 0, 2);
        }
    }
}
