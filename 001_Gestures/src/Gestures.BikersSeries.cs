/*
 * Runs a one-player heist mission as a blocking loop inside the script: it picks a random spawn
 * point, places a van and eight armed guards there, and then tracks the player through numbered
 * stages until the van reaches a fixed warehouse point. Each pass of the loop first checks the two
 * failure conditions, which are a wrecked van and a dead player. It then clears map markers from
 * guards that have died and runs the block for the current value of progress. The spawn point is
 * kept in Globals.xpos, ypos, zpos and heading, so the failure and success paths can clear peds
 * and vehicles around it later. Every exit resets black, black2, black3, progress and
 * Globals.progress to their idle values.
 */
using GTA;
using GTA.Native;
using GTA.Math;
using System;
using NativeUI;
using NAudio;

namespace Gestures {
  public partial class Gestures : Script {
    /// <summary>
    /// Does not return until the mission passes or fails. Control goes back to the game only
    /// through the Wait calls, so every stage is polled on each pass rather than driven by events.
    /// </summary>
    public void SeriesBikers() {
      // The loop runs while this flag is true. Each exit path sets it to false, together with
      // black2, black3 and both progress counters.
      black = true;
      while (black) {
        // TickWhile runs first on every pass, and then Wait(5) yields to the game for about 5 ms
        // before the checks below read the world state.
        TickWhile();
        Wait(5);
        // This failure check only runs once progress is at least 1, that is, after stage 0 has
        // assigned Van for this run.
        if (Van != null) {
          if (progress >= 1) {
            if (!Van.IsDriveable) {
              // The van failure path resets the flags first, then removes every map marker, stops
              // the music and clears the spawn area. It finally notifies the player and returns,
              // so none of the stage blocks below run on this pass.
              black = false;
              black2 = false;
              black3 = false;
              Globals.progress = 0;
              progress = 0;
              // Each entity is null-checked before its blip is touched, so a guard field that was
              // never assigned is skipped. The same null-and-exists pattern repeats for g1 through
              // g21.
              if (Van != null) {
                if (Van.CurrentBlip.Exists()) {
                  Van.CurrentBlip.Remove();
                }
              }
              if (g1 != null) {
                if (g1.CurrentBlip.Exists()) {
                  g1.CurrentBlip.Remove();
                }
              }
              if (g2 != null) {
                if (g2.CurrentBlip.Exists()) {
                  g2.CurrentBlip.Remove();
                }
              }
              if (g3 != null) {
                if (g3.CurrentBlip.Exists()) {
                  g3.CurrentBlip.Remove();
                }
              }
              if (g4 != null) {
                if (g4.CurrentBlip.Exists()) {
                  g4.CurrentBlip.Remove();
                }
              }
              if (g5 != null) {
                if (g5.CurrentBlip.Exists()) {
                  g5.CurrentBlip.Remove();
                }
              }
              if (g6 != null) {
                if (g6.CurrentBlip.Exists()) {
                  g6.CurrentBlip.Remove();
                }
              }
              if (g7 != null) {
                if (g7.CurrentBlip.Exists()) {
                  g7.CurrentBlip.Remove();
                }
              }
              if (g8 != null) {
                if (g8.CurrentBlip.Exists()) {
                  g8.CurrentBlip.Remove();
                }
              }
              if (g9 != null) {
                if (g9.CurrentBlip.Exists()) {
                  g9.CurrentBlip.Remove();
                }
              }
              if (g10 != null) {
                if (g10.CurrentBlip.Exists()) {
                  g10.CurrentBlip.Remove();
                }
              }
              if (g11 != null) {
                if (g11.CurrentBlip.Exists()) {
                  g11.CurrentBlip.Remove();
                }
              }
              if (g12 != null) {
                if (g12.CurrentBlip.Exists()) {
                  g12.CurrentBlip.Remove();
                }
              }
              if (g13 != null) {
                if (g13.CurrentBlip.Exists()) {
                  g13.CurrentBlip.Remove();
                }
              }
              if (g14 != null) {
                if (g14.CurrentBlip.Exists()) {
                  g14.CurrentBlip.Remove();
                }
              }
              if (g15 != null) {
                if (g15.CurrentBlip.Exists()) {
                  g15.CurrentBlip.Remove();
                }
              }
              if (g16 != null) {
                if (g16.CurrentBlip.Exists()) {
                  g16.CurrentBlip.Remove();
                }
              }
              if (g17 != null) {
                if (g17.CurrentBlip.Exists()) {
                  g17.CurrentBlip.Remove();
                }
              }
              if (g18 != null) {
                if (g18.CurrentBlip.Exists()) {
                  g18.CurrentBlip.Remove();
                }
              }
              if (g19 != null) {
                if (g19.CurrentBlip.Exists()) {
                  g19.CurrentBlip.Remove();
                }
              }
              if (g20 != null) {
                if (g20.CurrentBlip.Exists()) {
                  g20.CurrentBlip.Remove();
                }
              }
              if (g21 != null) {
                if (g21.CurrentBlip.Exists()) {
                  g21.CurrentBlip.Remove();
                }
              }
              // Prepares the stop event, waits half a second, triggers it, and then cancels both
              // the start and stop events so that neither stays queued.
              Function.Call(Hash.PREPARE_MUSIC_EVENT, "PAP2_STOP");
              Wait(500);
              Function.Call(Hash.TRIGGER_MUSIC_EVENT, "PAP2_STOP");
              Function.Call(Hash.CANCEL_MUSIC_EVENT, "PAP2_START");
              Function.Call(Hash.CANCEL_MUSIC_EVENT, "PAP2_STOP");
              if (tblip != null) {
                if (tblip.Exists()) {
                  tblip.Remove();
                }
              }
              // These resets repeat the ones at the top of this branch. This is harmless, because
              // the values are already cleared.
              Globals.progress = 0;
              black2 = false;
              black = false;
              // Deletes every ped within 80 units and every vehicle within 60 units of the stored
              // spawn point. This removes any guards that are still alive, along with the van if
              // it is still nearby.
              Ped[] nearbyPeds = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 80);
              for (int i=0; i < nearbyPeds.Length; i++) {
                nearbyPeds[i].Delete();
              }
              foreach (Vehicle car in World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60)) {
                car.Delete();
              }
              progress = 0;
              // Plays the awards sound and posts the failure notice. The return that follows
              // leaves the method at once.
              Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
              UI.Notify("~b~Heist: ~w~Heist failed, the van was destroyed.");
              return;
            }
          }
        }
        // On every pass, a guard who has died loses its red marker while its body stays in the
        // world. Guards that are still alive keep their markers until one of the exit paths
        // removes them.
        if (g1 != null) {
          if (g1.IsDead) {
            if (g1.CurrentBlip.Exists()) {
              g1.CurrentBlip.Remove();
            }
          }
        }
        if (g2 != null) {
          if (g2.IsDead) {
            if (g2.CurrentBlip.Exists()) {
              g2.CurrentBlip.Remove();
            }
          }
        }
        if (g3 != null) {
          if (g3.IsDead) {
            if (g3.CurrentBlip.Exists()) {
              g3.CurrentBlip.Remove();
            }
          }
        }
        if (g4 != null) {
          if (g4.IsDead) {
            if (g4.CurrentBlip.Exists()) {
              g4.CurrentBlip.Remove();
            }
          }
        }
        if (g5 != null) {
          if (g5.IsDead) {
            if (g5.CurrentBlip.Exists()) {
              g5.CurrentBlip.Remove();
            }
          }
        }
        if (g6 != null) {
          if (g6.IsDead) {
            if (g6.CurrentBlip.Exists()) {
              g6.CurrentBlip.Remove();
            }
          }
        }
        if (g7 != null) {
          if (g7.IsDead) {
            if (g7.CurrentBlip.Exists()) {
              g7.CurrentBlip.Remove();
            }
          }
        }
        if (g8 != null) {
          if (g8.IsDead) {
            if (g8.CurrentBlip.Exists()) {
              g8.CurrentBlip.Remove();
            }
          }
        }
        if (g9 != null) {
          if (g9.IsDead) {
            if (g9.CurrentBlip.Exists()) {
              g9.CurrentBlip.Remove();
            }
          }
        }
        if (g10 != null) {
          if (g10.IsDead) {
            if (g10.CurrentBlip.Exists()) {
              g10.CurrentBlip.Remove();
            }
          }
        }
        if (g11 != null) {
          if (g11.IsDead) {
            if (g11.CurrentBlip.Exists()) {
              g11.CurrentBlip.Remove();
            }
          }
        }
        if (g12 != null) {
          if (g12.IsDead) {
            if (g12.CurrentBlip.Exists()) {
              g12.CurrentBlip.Remove();
            }
          }
        }
        if (g13 != null) {
          if (g13.IsDead) {
            if (g13.CurrentBlip.Exists()) {
              g13.CurrentBlip.Remove();
            }
          }
        }
        if (g14 != null) {
          if (g14.IsDead) {
            if (g14.CurrentBlip.Exists()) {
              g14.CurrentBlip.Remove();
            }
          }
        }
        if (g15 != null) {
          if (g15.IsDead) {
            if (g15.CurrentBlip.Exists()) {
              g15.CurrentBlip.Remove();
            }
          }
        }
        if (g16 != null) {
          if (g16.IsDead) {
            if (g16.CurrentBlip.Exists()) {
              g16.CurrentBlip.Remove();
            }
          }
        }
        if (g17 != null) {
          if (g17.IsDead) {
            if (g17.CurrentBlip.Exists()) {
              g17.CurrentBlip.Remove();
            }
          }
        }
        if (g18 != null) {
          if (g18.IsDead) {
            if (g18.CurrentBlip.Exists()) {
              g18.CurrentBlip.Remove();
            }
          }
        }
        if (g19 != null) {
          if (g19.IsDead) {
            if (g19.CurrentBlip.Exists()) {
              g19.CurrentBlip.Remove();
            }
          }
        }
        if (g20 != null) {
          if (g20.IsDead) {
            if (g20.CurrentBlip.Exists()) {
              g20.CurrentBlip.Remove();
            }
          }
        }
        if (g21 != null) {
          if (g21.IsDead) {
            if (g21.CurrentBlip.Exists()) {
              g21.CurrentBlip.Remove();
            }
          }
        }
        // The player-death path mirrors the van failure path, with two differences: it kills the
        // global music instead of the stop events, and it posts no failure notice. It can fire at
        // any stage, including stage 0 before anything has spawned, because it is not gated on
        // progress.
        if (Game.Player.Character.IsDead) {
          black = false;
          black2 = false;
          black3 = false;
          Globals.progress = 0;
          progress = 0;
          if (Van != null) {
            if (Van.CurrentBlip.Exists()) {
              Van.CurrentBlip.Remove();
            }
          }
          if (g1 != null) {
            if (g1.CurrentBlip.Exists()) {
              g1.CurrentBlip.Remove();
            }
          }
          if (g2 != null) {
            if (g2.CurrentBlip.Exists()) {
              g2.CurrentBlip.Remove();
            }
          }
          if (g3 != null) {
            if (g3.CurrentBlip.Exists()) {
              g3.CurrentBlip.Remove();
            }
          }
          if (g4 != null) {
            if (g4.CurrentBlip.Exists()) {
              g4.CurrentBlip.Remove();
            }
          }
          if (g5 != null) {
            if (g5.CurrentBlip.Exists()) {
              g5.CurrentBlip.Remove();
            }
          }
          if (g6 != null) {
            if (g6.CurrentBlip.Exists()) {
              g6.CurrentBlip.Remove();
            }
          }
          if (g7 != null) {
            if (g7.CurrentBlip.Exists()) {
              g7.CurrentBlip.Remove();
            }
          }
          if (g8 != null) {
            if (g8.CurrentBlip.Exists()) {
              g8.CurrentBlip.Remove();
            }
          }
          if (g9 != null) {
            if (g9.CurrentBlip.Exists()) {
              g9.CurrentBlip.Remove();
            }
          }
          if (g10 != null) {
            if (g10.CurrentBlip.Exists()) {
              g10.CurrentBlip.Remove();
            }
          }
          if (g11 != null) {
            if (g11.CurrentBlip.Exists()) {
              g11.CurrentBlip.Remove();
            }
          }
          if (g12 != null) {
            if (g12.CurrentBlip.Exists()) {
              g12.CurrentBlip.Remove();
            }
          }
          if (g13 != null) {
            if (g13.CurrentBlip.Exists()) {
              g13.CurrentBlip.Remove();
            }
          }
          if (g14 != null) {
            if (g14.CurrentBlip.Exists()) {
              g14.CurrentBlip.Remove();
            }
          }
          if (g15 != null) {
            if (g15.CurrentBlip.Exists()) {
              g15.CurrentBlip.Remove();
            }
          }
          if (g16 != null) {
            if (g16.CurrentBlip.Exists()) {
              g16.CurrentBlip.Remove();
            }
          }
          if (g17 != null) {
            if (g17.CurrentBlip.Exists()) {
              g17.CurrentBlip.Remove();
            }
          }
          if (g18 != null) {
            if (g18.CurrentBlip.Exists()) {
              g18.CurrentBlip.Remove();
            }
          }
          if (g19 != null) {
            if (g19.CurrentBlip.Exists()) {
              g19.CurrentBlip.Remove();
            }
          }
          if (g20 != null) {
            if (g20.CurrentBlip.Exists()) {
              g20.CurrentBlip.Remove();
            }
          }
          if (g21 != null) {
            if (g21.CurrentBlip.Exists()) {
              g21.CurrentBlip.Remove();
            }
          }
          // Follows the same prepare, wait, trigger and cancel order as the other exits. It
          // cancels the start event that stage 0 triggered, so the mission music does not resume.
          Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
          Wait(500);
          Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
          Function.Call(Hash.CANCEL_MUSIC_EVENT, "TRV4_START");
          Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
          if (tblip != null) {
            if (tblip.Exists()) {
              tblip.Remove();
            }
          }
          Globals.progress = 0;
          black2 = false;
          black = false;
          // Clears the spawn area with the same radii as the van failure path: 80 units for peds
          // and 60 units for vehicles.
          Ped[] nearbyPeds = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 80);
          for (int i=0; i < nearbyPeds.Length; i++) {
            nearbyPeds[i].Delete();
          }
          foreach (Vehicle car in World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60)) {
            car.Delete();
          }
          progress = 0;
          return;
        } // IsDead.
        // Stage 0 runs once per mission. It announces the job, starts the music, chooses a spawn
        // point and creates the van and guards, then sets progress to 1.
        if (progress == 0) {
          // The one-second waits space out the sound, the on-screen shard and the music.
          // PREPARE_MUSIC_EVENT is issued a full second before TRIGGER_MUSIC_EVENT for the same
          // event.
          Wait(1000);
          Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Out_Of_Bounds_Timer", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
          BigMessageThread.MessageInstance.ShowSimpleShard("Heist", "Steal the Lost MC van transporting the pills.", 5000);
          Wait(1000);
          Function.Call(Hash.PREPARE_MUSIC_EVENT, "TRV4_START");
          Wait(1000);
          Function.Call(Hash.TRIGGER_MUSIC_EVENT, "TRV4_START");
          // The phone text and its arrival tone come after the music trigger, so they appear after
          // the shard has been shown.
          SendPictureNotification("Creep into the Lost camp, take out their guards, and bring their van to Ron. It should be loaded with meds.", "CHAR_TREVOR", 0, 1, "Trevor", "");
          Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Text_Arrive_Tone", "Phone_SoundSet_Default");
          System.Random chance=new System.Random();
          // Random.Next excludes its upper bound, so coords takes a value from 1 to 50. For
          // example, a draw of 3 places the van at (604.0385, -396.4045, 24.697) facing 204.2509.
          int coords=chance.Next(1, 51);
          if (coords == 1) {
            // Each numbered case writes the four shared Globals values: position x, y and z, and
            // the heading in degrees. Later code reads these values both to spawn the van and to
            // clear the area on every exit.
            Globals.xpos=-31.0336f;
            Globals.ypos=-1225.198f;
            Globals.zpos=28.851f;
            Globals.heading=226.2576f;
          }
          if (coords == 2) {
            Globals.xpos=135.7762f;
            Globals.ypos=-1072.225f;
            Globals.zpos=28.7116f;
            Globals.heading=228.0316f;
          }
          if (coords == 3) {
            Globals.xpos=604.0385f;
            Globals.ypos=-396.4045f;
            Globals.zpos=24.697f;
            Globals.heading=204.2509f;
          }
          if (coords == 4) {
            Globals.xpos=898.9889f;
            Globals.ypos=-1054.695f;
            Globals.zpos=32.7258f;
            Globals.heading=219.5583f;
          }
          if (coords == 5) {
            Globals.xpos=996.1717f;
            Globals.ypos=-1222.599f;
            Globals.zpos=25.1867f;
            Globals.heading=102.4434f;
          }
          if (coords == 6) {
            Globals.xpos=1198.1367f;
            Globals.ypos=-1546.85f;
            Globals.zpos=39.3003f;
            Globals.heading=29.815f;
          }
          if (coords == 7) {
            Globals.xpos=1261.2999f;
            Globals.ypos=-1892.014f;
            Globals.zpos=38.3961f;
            Globals.heading=273.4948f;
          }
          if (coords == 8) {
            Globals.xpos=1305.7002f;
            Globals.ypos=-2565.491f;
            Globals.zpos=44.4919f;
            Globals.heading=73.4681f;
          }
          if (coords == 9) {
            Globals.xpos=-2324.154f;
            Globals.ypos=283.3321f;
            Globals.zpos=169.3645f;
            Globals.heading=116.5601f;
          }
          if (coords == 10) {
            Globals.xpos=-1818.646f;
            Globals.ypos=779.3387f;
            Globals.zpos=137.3288f;
            Globals.heading=279.6969f;
          }
          if (coords == 11) {
            Globals.xpos=-438.0901f;
            Globals.ypos=876.8152f;
            Globals.zpos=235.2947f;
            Globals.heading=256.373f;
          }
          if (coords == 12) {
            Globals.xpos=-190.9651f;
            Globals.ypos=209.9167f;
            Globals.zpos=87.2201f;
            Globals.heading=82.4422f;
          }
          if (coords == 13) {
            Globals.xpos=420.2954f;
            Globals.ypos=-1281.679f;
            Globals.zpos=30.1651f;
            Globals.heading=254.2647f;
          }
          if (coords == 14) {
            Globals.xpos=842.6916f;
            Globals.ypos=-1976.338f;
            Globals.zpos=29.1907f;
            Globals.heading=31.5236f;
          }
          if (coords == 15) {
            Globals.xpos=2540.2017f;
            Globals.ypos=-297.8917f;
            Globals.zpos=92.8917f;
            Globals.heading=254.8894f;
          }
          if (coords == 16) {
            Globals.xpos=617.1309f;
            Globals.ypos=608.8501f;
            Globals.zpos=128.8092f;
            Globals.heading=321.2125f;
          }
          if (coords == 17) {
            Globals.xpos=1729.1511f;
            Globals.ypos=3246.972f;
            Globals.zpos=41.1527f;
            Globals.heading=307.0197f;
          }
          if (coords == 18) {
            Globals.xpos=-570.7529f;
            Globals.ypos=5342.2554f;
            Globals.zpos=70.1233f;
            Globals.heading=348.5176f;
          }
          if (coords == 19) {
            Globals.xpos=255.9063f;
            Globals.ypos=6811.7915f;
            Globals.zpos=15.5697f;
            Globals.heading=178.3986f;
          }
          if (coords == 20) {
            Globals.xpos=-190.6484f;
            Globals.ypos=6294.6753f;
            Globals.zpos=31.3876f;
            Globals.heading=36.9539f;
          }
          if (coords == 21) {
            Globals.xpos=151.5796f;
            Globals.ypos=-1283.938f;
            Globals.zpos=29.1278f;
            Globals.heading=211.3872f;
          }
          if (coords == 22) {
            Globals.xpos=111.2122f;
            Globals.ypos=-1223.538f;
            Globals.zpos=28.8059f;
            Globals.heading=9.7907f;
          }
          if (coords == 23) {
            Globals.xpos=12.0863f;
            Globals.ypos=-1081.8f;
            Globals.zpos=37.6666f;
            Globals.heading=344.0495f;
          }
          if (coords == 24) {
            Globals.xpos=-160.7469f;
            Globals.ypos=-1035.633f;
            Globals.zpos=27.1716f;
            Globals.heading=251.8479f;
          }
          if (coords == 25) {
            Globals.xpos=1884.6641f;
            Globals.ypos=416.5974f;
            Globals.zpos=162.5727f;
            Globals.heading=351.4189f;
          }
          // Entries 26 and 41 set the same values as 25 and 40. As a result, those two spots are
          // each picked with a chance of 2 in 50, while every other single entry has a chance of 1
          // in 50.
          if (coords == 26) {
            Globals.xpos=1884.6641f;
            Globals.ypos=416.5974f;
            Globals.zpos=162.5727f;
            Globals.heading=351.4189f;
          }
          if (coords == 27) {
            Globals.xpos=-5.5512f;
            Globals.ypos=-636.1646f;
            Globals.zpos=35.6231f;
            Globals.heading=15.5534f;
          }
          if (coords == 28) {
            Globals.xpos=-1492.376f;
            Globals.ypos=-197.9037f;
            Globals.zpos=50.2964f;
            Globals.heading=65.0827f;
          }
          if (coords == 29) {
            Globals.xpos=-2170.708f;
            Globals.ypos=-409.0391f;
            Globals.zpos=13.2442f;
            Globals.heading=334.2442f;
          }
          if (coords == 30) {
            Globals.xpos=-2534.383f;
            Globals.ypos=2332.6897f;
            Globals.zpos=32.9594f;
            Globals.heading=65.9842f;
          }
          if (coords == 31) {
            Globals.xpos=-2530.901f;
            Globals.ypos=2849.828f;
            Globals.zpos=2.9738f;
            Globals.heading=247.2595f;
          }
          if (coords == 32) {
            Globals.xpos=374.0233f;
            Globals.ypos=3592.9631f;
            Globals.zpos=33.2259f;
            Globals.heading=289.5277f;
          }
          if (coords == 33) {
            Globals.xpos=1589.8053f;
            Globals.ypos=3525.7646f;
            Globals.zpos=35.9645f;
            Globals.heading=321.7238f;
          }
          if (coords == 34) {
            Globals.xpos=1981.5077f;
            Globals.ypos=3772.346f;
            Globals.zpos=32.0818f;
            Globals.heading=203.4494f;
          }
          if (coords == 35) {
            Globals.xpos=1309.1904f;
            Globals.ypos=4327.671f;
            Globals.zpos=38.0687f;
            Globals.heading=315.2767f;
          }
          if (coords == 36) {
            Globals.xpos=3319.0337f;
            Globals.ypos=5145.941f;
            Globals.zpos=18.189f;
            Globals.heading=86.8657f;
          }
          if (coords == 37) {
            Globals.xpos=22.8936f;
            Globals.ypos=-1307.766f;
            Globals.zpos=29.1239f;
            Globals.heading=289.6398f;
          }
          if (coords == 38) {
            Globals.xpos=157.5797f;
            Globals.ypos=-1514.134f;
            Globals.zpos=29.0288f;
            Globals.heading=211.2521f;
          }
          if (coords == 39) {
            Globals.xpos=1082.1708f;
            Globals.ypos=-794.4644f;
            Globals.zpos=58.1878f;
            Globals.heading=285.3613f;
          }
          if (coords == 40) {
            Globals.xpos=628.883f;
            Globals.ypos=143.9658f;
            Globals.zpos=95.6974f;
            Globals.heading=44.9f;
          }
          if (coords == 41) {
            Globals.xpos=628.883f;
            Globals.ypos=143.9658f;
            Globals.zpos=95.6974f;
            Globals.heading=44.9f;
          }
          if (coords == 42) {
            // From entry 42 on, the values are whole numbers, which convert implicitly to the
            // float fields.
            Globals.xpos=82;
            Globals.ypos=3751;
            Globals.zpos=39;
            Globals.heading=173;
          }
          if (coords == 43) {
            Globals.xpos=1274;
            Globals.ypos=-3228;
            Globals.zpos=5;
            Globals.heading=56;
          }
          if (coords == 44) {
            Globals.xpos=1309;
            Globals.ypos=4325;
            Globals.zpos=38;
            Globals.heading=325;
          }
          if (coords == 45) {
            Globals.xpos=211;
            Globals.ypos=7003;
            Globals.zpos=2;
            Globals.heading=139;
          }
          if (coords == 46) {
            Globals.xpos=1565;
            Globals.ypos=-2163;
            Globals.zpos=77;
            Globals.heading=356;
          }
          if (coords == 47) {
            Globals.xpos=1233;
            Globals.ypos=3583;
            Globals.zpos=34;
            Globals.heading=351;
          }
          if (coords == 48) {
            Globals.xpos=2577;
            Globals.ypos=408;
            Globals.zpos=108;
            Globals.heading=210;
          }
          if (coords == 49) {
            Globals.xpos=-1905;
            Globals.ypos=2044;
            Globals.zpos=140;
            Globals.heading=197;
          }
          if (coords == 50) {
            Globals.xpos=3327;
            Globals.ypos=5454;
            Globals.zpos=18;
            Globals.heading=154;
          }
          if (coords == 51) {
            Globals.xpos=2107;
            Globals.ypos=4790;
            Globals.zpos=41;
            Globals.heading=88;
          }
          // This is the hash of the relationship group name. It is applied to each guard below so
          // that all eight guards share that group.
          int relationship=Function.Call<int>(Hash.GET_HASH_KEY, "HATES_PLAYER");
          // Removes any peds and vehicles already within 60 units of the chosen point before the
          // van and guards are created there.
          Ped[] nearbyPeds = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60);
          for (int i=0; i < nearbyPeds.Length; i++) {
            nearbyPeds[i].Delete();
          }
          foreach (Vehicle car in World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60)) {
            car.Delete();
          }
          // Requests the van model and then polls every 50 ms until it has loaded. There is no
          // time limit, so the stage waits as long as loading takes.
          new Model(VehicleHash.GBurrito2).Request();
          while (!new Model(VehicleHash.GBurrito2).IsLoaded) Wait(50);
          // The van spawns exactly at the stored point and heading. Its blue marker has a route
          // enabled, which guides the player to the camp.
          Van=World.CreateVehicle(VehicleHash.GBurrito2, new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), Globals.heading);
          Van.AddBlip();
          Van.CurrentBlip.Sprite=(BlipSprite)130;
          Van.CurrentBlip.Color=BlipColor.Blue;
          Van.CurrentBlip.ShowRoute=true;
          // All eight guards spawn at the same point, offset by +10 in x and +5 in y from the van.
          // Each one gets 250 health, a weapon with 9999 rounds and the shared relationship group.
          // Each then wanders around the spawn point within its own radius, which ranges from 20
          // to 75 units.
          g1=World.CreatePed(PedHash.Lost01GFY, new Vector3(Globals.xpos + 10, Globals.ypos + 5, Globals.zpos));
          g1.Health=250;
          g1.Weapons.Give(WeaponHash.PumpShotgunMk2, 9999, true, true);
          Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g1, relationship);
          g1.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 20);
          g2=World.CreatePed(PedHash.Lost01GMY, new Vector3(Globals.xpos + 10, Globals.ypos + 5, Globals.zpos));
          g2.Health=250;
          g2.Weapons.Give(WeaponHash.AssaultRifleMk2, 9999, true, true);
          Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g2, relationship);
          g2.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 35);
          g3=World.CreatePed(PedHash.Lost02GMY, new Vector3(Globals.xpos + 10, Globals.ypos + 5, Globals.zpos));
          g3.Health=250;
          g3.Weapons.Give(WeaponHash.MicroSMG, 9999, true, true);
          Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g3, relationship);
          g3.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 30);
          g4=World.CreatePed(PedHash.Lost03GMY, new Vector3(Globals.xpos + 10, Globals.ypos + 5, Globals.zpos));
          g4.Health=250;
          g4.Weapons.Give(WeaponHash.PumpShotgunMk2, 9999, true, true);
          Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g4, relationship);
          g4.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 40);
          g5=World.CreatePed(PedHash.Lost01GFY, new Vector3(Globals.xpos + 10, Globals.ypos + 5, Globals.zpos));
          g5.Health=250;
          g5.Weapons.Give(WeaponHash.AssaultSMG, 9999, true, true);
          Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g5, relationship);
          g5.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60);
          g6=World.CreatePed(PedHash.Lost01GMY, new Vector3(Globals.xpos + 10, Globals.ypos + 5, Globals.zpos));
          g6.Health=250;
          g6.Weapons.Give(WeaponHash.AssaultSMG, 9999, true, true);
          Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g6, relationship);
          g6.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 75);
          g7=World.CreatePed(PedHash.Lost01GFY, new Vector3(Globals.xpos + 10, Globals.ypos + 5, Globals.zpos));
          g7.Health=250;
          g7.Weapons.Give(WeaponHash.RevolverMk2, 9999, true, true);
          Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g7, relationship);
          g7.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 50);
          g8=World.CreatePed(PedHash.Lost02GMY, new Vector3(Globals.xpos + 10, Globals.ypos + 5, Globals.zpos));
          g8.Health=250;
          g8.Weapons.Give(WeaponHash.MarksmanRifleMk2, 9999, true, true);
          Function.Call(Hash.SET_PED_RELATIONSHIP_GROUP_HASH, g8, relationship);
          g8.Task.WanderAround(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 60);
          // Guard markers are red, drawn at 0.6 scale and shown only at short range. Because of
          // this, they appear on the map only when the player is near the camp.
          g1.AddBlip();
          g1.CurrentBlip.Color=BlipColor.Red;
          g1.CurrentBlip.Scale=0.6f;
          g1.CurrentBlip.IsShortRange=true;
          g2.AddBlip();
          g2.CurrentBlip.Color=BlipColor.Red;
          g2.CurrentBlip.Scale=0.6f;
          g2.CurrentBlip.IsShortRange=true;
          g3.AddBlip();
          g3.CurrentBlip.Color=BlipColor.Red;
          g3.CurrentBlip.Scale=0.6f;
          g3.CurrentBlip.IsShortRange=true;
          g4.AddBlip();
          g4.CurrentBlip.Color=BlipColor.Red;
          g4.CurrentBlip.Scale=0.6f;
          g4.CurrentBlip.IsShortRange=true;
          g5.AddBlip();
          g5.CurrentBlip.Color=BlipColor.Red;
          g5.CurrentBlip.Scale=0.6f;
          g5.CurrentBlip.IsShortRange=true;
          g6.AddBlip();
          g6.CurrentBlip.Color=BlipColor.Red;
          g6.CurrentBlip.Scale=0.6f;
          g6.CurrentBlip.IsShortRange=true;
          g7.AddBlip();
          g7.CurrentBlip.Color=BlipColor.Red;
          g7.CurrentBlip.Scale=0.6f;
          g7.CurrentBlip.IsShortRange=true;
          g8.AddBlip();
          g8.CurrentBlip.Color=BlipColor.Red;
          g8.CurrentBlip.Scale=0.6f;
          g8.CurrentBlip.IsShortRange=true;
          // The stage blocks are separate if statements, not else-if branches, so setting progress
          // here lets the stage 1 block below run in this same pass.
          progress = 1;
        } // progress 0.
        // Stage 1 repeats the subtitle on every pass until the player is seated in Van. It then
        // removes the van marker and moves on.
        if (progress == 1) {
          if (Game.Player.Character.CurrentVehicle != Van) {
            UI.ShowSubtitle("Steal the ~b~Lost MC van.", 5000);
          }
          if (Game.Player.Character.CurrentVehicle == Van) {
            if (Van != null) {
              if (Van.CurrentBlip.Exists()) {
                Van.CurrentBlip.Remove();
              }
            }
            progress = 2;
          }
        } // progress 1.
        // Stage 2 holds the mission while the player has any wanted level. Once the level reaches
        // 0, it creates the yellow warehouse marker and moves to stage 3.
        if (progress == 2) {
          if (Game.Player.WantedLevel >= 1) {
            UI.ShowSubtitle("Lose the Cops.", 5000);
          }
          if (Game.Player.WantedLevel < 1) {
            // The point (606, -404, 24) is hard-coded. The stage 4 distance test and the stage 5
            // vehicle cleanup use the same point, so all three must be changed together.
            tblip=World.CreateBlip(new Vector3(606f, -404f, 24f));
            tblip.Color=BlipColor.Yellow;
            tblip.Name="Warehouse";
            tblip.ShowRoute=true;
            progress = 3;
          }
        } // progress 2.
        // In stages 3 and 4, gaining a wanted level removes the warehouse marker and sends the
        // mission back to stage 2. Stage 2 then recreates the marker once the cops are lost.
        if (progress == 3) {
          if (Game.Player.WantedLevel >= 1) {
            if (tblip != null) {
              if (tblip.Exists()) {
                tblip.Remove();
              }
            }
            progress = 2;
          }
          // When the player is out of the van, a red van marker with a route is added, but only if
          // none exists, so the marker is not stacked on every pass. The warehouse route is hidden
          // so that only one route shows.
          if (Game.Player.Character.CurrentVehicle != Van) {
            UI.ShowSubtitle("Get back in the ~b~Lost MC van.", 5000);
            if (Van != null) {
              if (!Van.CurrentBlip.Exists()) {
                Van.AddBlip();
                Van.CurrentBlip.Sprite=(BlipSprite)130;
                Van.CurrentBlip.Color=BlipColor.Red;
                Van.CurrentBlip.ShowRoute=true;
              }
            }
            if (tblip != null) {
              if (tblip.Exists()) {
                tblip.ShowRoute=false;
              }
            }
          }
          // When the player is back in the van, its marker is removed and the warehouse route is
          // turned back on. Stage 3 advances to 4 at this point.
          if (Game.Player.Character.CurrentVehicle == Van) {
            UI.ShowSubtitle("Deliver the ~r~Lost MC van ~w~to the ~y~warehouse.", 5000);
            if (Van != null) {
              if (Van.CurrentBlip.Exists()) {
                Van.CurrentBlip.Remove();
              }
            }
            tblip.ShowRoute=true;
            progress = 4;
          }
        } // progress 3.
        // Stage 4 repeats the stage 3 checks on every pass without advancing through them. It
        // advances only on the distance test below.
        if (progress == 4) {
          if (Game.Player.WantedLevel >= 1) {
            if (tblip != null) {
              if (tblip.Exists()) {
                tblip.Remove();
              }
            }
            progress = 2;
          }
          if (Game.Player.Character.CurrentVehicle != Van) {
            UI.ShowSubtitle("Get back in the ~b~Lost MC van.", 5000);
            if (Van != null) {
              if (!Van.CurrentBlip.Exists()) {
                Van.AddBlip();
                Van.CurrentBlip.Sprite=(BlipSprite)130;
                Van.CurrentBlip.Color=BlipColor.Red;
                Van.CurrentBlip.ShowRoute=true;
              }
            }
            if (tblip != null) {
              if (tblip.Exists()) {
                tblip.ShowRoute=false;
              }
            }
          }
          if (Game.Player.Character.CurrentVehicle == Van) {
            UI.ShowSubtitle("Deliver the ~b~Lost MC van ~w~to the ~y~warehouse.", 5000);
            if (Van != null) {
              if (Van.CurrentBlip.Exists()) {
                Van.CurrentBlip.Remove();
              }
            }
            tblip.ShowRoute=true;
          }
          // Completion depends on the player's own position being less than 10 units from the
          // warehouse point. The test does not look at whether the player is in the van.
          bool close=Game.Player.Character.Position.DistanceTo(new Vector3(606f, -404f, 24f)) < 10f;
          if (close) {
            progress = 5;
          }
        } // progress 4.
        // Stage 5 handles success. It resets all flags first, so the while condition ends the loop
        // after this pass. It then plays the closing cutscene, pays out and clears the spawn area.
        if (progress == 5) {
          black = false;
          black2 = false;
          black3 = false;
          Globals.progress = 0;
          progress = 0;
          Function.Call(Hash.PREPARE_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
          Wait(500);
          Function.Call(Hash.TRIGGER_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
          Function.Call(Hash.CANCEL_MUSIC_EVENT, "TRV4_START");
          Function.Call(Hash.CANCEL_MUSIC_EVENT, "GLOBAL_KILL_MUSIC");
          if (tblip != null) {
            if (tblip.Exists()) {
              tblip.Remove();
            }
          }
          // The screen is faded out before vehicles are deleted and the cutscene is set up, so
          // those changes happen behind a black screen.
          Wait(50);
          Game.FadeScreenOut(1000);
          Wait(1000);
          // Deletes every vehicle within 20 units of the warehouse point, which includes the
          // delivered van if it is there.
          foreach (Vehicle car in World.GetNearbyVehicles(new Vector3(606f, -404f, 24f), 20)) {
            car.Delete();
          }
          // Requests both the player's current model and the model used for the three extra
          // cutscene peds, each with a 10-second request timeout. It then polls each model until
          // loaded, without a limit.
          Model model=Game.Player.Character.Model;
          model.Request(10000);
          Model v=-1404353274;
          v.Request(10000);
          while (!model.IsLoaded) {
            Wait(50);
          }
          while (!v.IsLoaded) {
            Wait(50);
          }
          // saveOutfit runs on the player before the cutscene is registered, and setOutit runs
          // after the cutscene starts. This order must be kept.
          saveOutfit(Game.Player.Character);
          // The three extra peds are created at the player's position and made fully transparent
          // with an alpha of 0.
          cutscene1=World.CreatePed(-1404353274, Game.Player.Character.Position);
          cutscene2=World.CreatePed(-1404353274, Game.Player.Character.Position);
          cutscene3=World.CreatePed(-1404353274, Game.Player.Character.Position);
          Function.Call(Hash.SET_ENTITY_ALPHA, cutscene1, 0, false);
          Function.Call(Hash.SET_ENTITY_ALPHA, cutscene2, 0, false);
          Function.Call(Hash.SET_ENTITY_ALPHA, cutscene3, 0, false);
          // The cutscene is requested, and then the code waits a fixed 1.5 seconds instead of
          // polling for it to load.
          Function.Call(Hash.REQUEST_CUTSCENE, "mph_nar_bik_ext");
          Wait(1500);
          // The three extra peds are registered under the handles MP_2 to MP_4, and the player
          // under MP_1. All four registrations pass the player's model.
          Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene1, "MP_2", 0, Game.Player.Character.Model, 64);
          Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene2, "MP_3", 0, Game.Player.Character.Model, 64);
          Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, cutscene3, "MP_4", 0, Game.Player.Character.Model, 64);
          Function.Call(Hash.REGISTER_ENTITY_FOR_CUTSCENE, Game.Player.Character, "MP_1", 0, Game.Player.Character.Model, 64);
          Wait(250);
          // START_CUTSCENE is called after a short pause that follows registration. setOutit is
          // then called twice on the player, 100 ms later, before the screen fades back in.
          Function.Call(Hash.START_CUTSCENE, 8);
          Wait(100);
          setOutit(Game.Player.Character);
          setOutit(Game.Player.Character);
          Game.FadeScreenIn(1000);
          // Polls every 50 ms until the cutscene stops. Only after that are the extra peds
          // deleted.
          while (Function.Call<bool>(Hash.IS_CUTSCENE_PLAYING, 8)) {
            Wait(50);
          }
          cutscene1.Delete();
          cutscene2.Delete();
          cutscene3.Delete();
          Wait(1000);
          Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "Mission_Pass_Notify", "DLC_HEISTS_GENERAL_FRONTEND_SOUNDS", 1);
          BigMessageThread.MessageInstance.ShowColoredShard("HEIST PASSED", "", HudColor.HUD_COLOUR_BLACK, HudColor.HUD_COLOUR_YELLOW, 5000);
          Wait(3000);
          // Random.Next(5000, 10000) returns a value from 5000 to 9999. For example, a draw of
          // 7321 shows "$7321" in the notice and adds 7321 to the player's money.
          System.Random rand=new System.Random();
          int funds=rand.Next(5000, 10000);
          Function.Call(Hash.PLAY_SOUND_FRONTEND, -1, "CHALLENGE_UNLOCKED", "HUD_AWARDS", 1);
          UI.Notify("~w~Trevor deposited ~g~$" + funds.ToString() + " ~w~in to your account.");
          Game.Player.Money += funds;
          // Clears the spawn area with an 80-unit radius for both peds and vehicles, removing any
          // guards left at the camp.
          Ped[] nearbyPeds = World.GetNearbyPeds(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 80);
          for (int i=0; i < nearbyPeds.Length; i++) {
            nearbyPeds[i].Delete();
          }
          foreach (Vehicle car in World.GetNearbyVehicles(new Vector3(Globals.xpos, Globals.ypos, Globals.zpos), 80)) {
            car.Delete();
          }
          // Repeats the resets made at the start of stage 5. The while condition then sees black
          // as false, and the method returns.
          black = false;
          black2 = false;
          black3 = false;
          Globals.progress = 0;
          progress = 0;
        } // progress 5.
      } // black == true.
    } // SeriesBikers().
  } // Gestures.
} // Namespace.
