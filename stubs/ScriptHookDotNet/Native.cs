// Plain stand-in for the game's script hook (not the game): natives called by name.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace GTA.Native
{
    public class Parameter
    {
        internal readonly object value;
        internal Parameter(object v) { value = v; }
        public object Value => value is Pointer p ? p.Value : value;
        public static implicit operator Parameter(int v) => new Parameter(v);
        public static implicit operator Parameter(uint v) => new Parameter((int)v);
        public static implicit operator Parameter(float v) => new Parameter(v);
        public static implicit operator Parameter(double v) => new Parameter((float)v);
        public static implicit operator Parameter(byte v) => new Parameter((int)v);
        public static implicit operator Parameter(bool v) => new Parameter(v);
        public static implicit operator Parameter(string v) => new Parameter(v);
        public static implicit operator Parameter(Pointer v) => new Parameter(v);
        public static implicit operator Parameter(Vehicle v) => new Parameter(v);
        public static implicit operator Parameter(Ped v) => new Parameter(v);
        public static implicit operator Parameter(Camera v) => new Parameter(v);
        public static implicit operator Parameter(GTA.Object v) => new Parameter(v);
    }

    public class Pointer
    {
        readonly Type type;
        object value;
        public Pointer(Type type) { this.type = type; value = type.IsValueType ? Activator.CreateInstance(type) : null; }
        public object Value => value;
        public void SetValue(object v) => value = v == null || type.IsInstanceOfType(v) ? v : Convert.ChangeType(v, type, CultureInfo.InvariantCulture);
    }

    public static class Function
    {
        public static void Call(string name, params Parameter[] args) => Natives.Call(name, args ?? new Parameter[0]);
        public static T Call<T>(string name, params Parameter[] args)
        {
            object r = Natives.Call(name, args ?? new Parameter[0]);
            if (r == null) return default(T);
            return r is T t ? t : (T)Convert.ChangeType(r, typeof(T), CultureInfo.InvariantCulture);
        }
    }

    // The natives the mod calls, each acting on the stand-in's world.
    internal static class Natives
    {
        static object[] A;
        static int I(int i) => i >= A.Length ? 0 : A[i] is bool b ? (b ? 1 : 0) : A[i] is @base.iHandleObject h ? h.Handle : Convert.ToInt32(A[i], CultureInfo.InvariantCulture);
        static float F(int i) => i >= A.Length ? 0 : Convert.ToSingle(A[i], CultureInfo.InvariantCulture);
        static bool B(int i) => i < A.Length && (A[i] is bool b ? b : I(i) != 0);
        static string S(int i) => i >= A.Length ? "" : Convert.ToString(A[i], CultureInfo.InvariantCulture);
        static Vehicle V(int i) => i < A.Length && A[i] is Vehicle v && v.Alive ? v : null;
        static @base.Object E(int i) => i < A.Length && A[i] is @base.Object o && o.Alive ? o : null;
        static Camera C(int i) => i < A.Length ? A[i] as Camera : null;
        static Vector3 P3(int i) => new Vector3(F(i), F(i + 1), F(i + 2));
        static void Out(int i, object v) { if (i < A.Length && A[i] is Pointer p) p.SetValue(v); }

        /// <summary>
        /// Several entries do less than the game's natives: the text style setters such as font,
        /// centring, wrap and justify, SET_VARIABLE_ON_SOUND and REQUEST_CAR_RECORDING do nothing,
        /// and IS_BUTTON_PRESSED and IS_CAR_IN_WATER always give false. The game instead applies
        /// the text style, loads the recording and reports the real pad and car state.
        /// </summary>
        static readonly Dictionary<string, Func<object>> Table = new Dictionary<string, Func<object>>
        {
            ["TIMERA"] = () => Sim.Time,
            ["GET_HASH_KEY"] = () => GameProcess.Image.Hash(S(0)),
            ["ASCII_INT_TO_STRING"] = () => ((char)I(0)).ToString(),
            ["GENERATE_RANDOM_INT_IN_RANGE"] = () => { Out(2, Sim.Rnd.Next(I(0), Math.Max(I(0), I(1)))); return null; },
            ["GET_MOUSE_WHEEL"] = () => { Out(0, Sim.Wheel); return Sim.Wheel; },
            ["GET_GAME_VIEWPORT_ID"] = () => { Out(0, 1); return null; },
            ["GET_SCRIPT_RENDER_ID"] = () => { Out(0, 1); return null; },
            ["GET_MOBILE_PHONE_RENDER_ID"] = () => { Out(0, 2); return null; },
            ["GET_VIEWPORT_POSITION_OF_COORD"] = () =>
            {
                var s = Game.CurrentCamera.Project(P3(0)) ?? new Vector2(-1, -1);
                Out(4, s.X); Out(5, s.Y); return null;
            },
            ["IS_BUTTON_PRESSED"] = () => false,
            ["GET_POSITION_OF_ANALOGUE_STICKS"] = () => { for (int i = 1; i <= 4; i++) Out(i, 0); return null; },
            ["GET_PAD_PITCH_ROLL"] = () => { Out(1, 0f); Out(2, 0f); return null; },
            ["ALLOW_THIS_SCRIPT_TO_BE_PAUSED"] = () => Flag("script_pausable", B(0)),
            ["DISABLE_PAUSE_MENU"] = () => Flag("pause_menu_disabled", B(0)),
            ["SET_TIMECYCLE_MODIFIER"] = () => Sim.Timecycle = S(0),
            ["CLEAR_TIMECYCLE_MODIFIER"] = () => Sim.Timecycle = null,
            ["PLAY_SOUND_FRONTEND"] = () => Sim.Sound = S(1),
            ["PLAY_SOUND_FROM_VEHICLE"] = () => Sim.Sound = S(1),
            ["SET_VARIABLE_ON_SOUND"] = () => null,
            ["SET_TEXT_FONT"] = () => null,
            ["SET_TEXT_CENTRE"] = () => null,
            ["SET_TEXT_DROPSHADOW"] = () => null,
            ["SET_TEXT_SCALE"] = () => Sim.TextScale = F(0),
            ["SET_TEXT_WRAP"] = () => null,
            ["SET_TEXT_COLOUR"] = () => Sim.TextColour = $"{I(0)},{I(1)},{I(2)},{I(3)}",
            ["SET_TEXT_JUSTIFY"] = () => null,
            ["SET_TEXT_EDGE"] = () => null,
            ["GET_STRING_WIDTH_WITH_STRING"] = () => S(1).Length * Sim.TextScale / 20f,
            ["DISPLAY_TEXT_WITH_LITERAL_STRING"] = () => { Sim.Draw($"text {Sim.F(F(0))} {Sim.F(F(1))} {S(3)}" + (Sim.TextColour == "255,255,255,255" ? "" : " colour=" + Sim.TextColour)); Sim.TextColour = "255,255,255,255"; return null; },
            ["DRAW_RECT"] = () => { Sim.Draw($"rect {Sim.F(F(0))} {Sim.F(F(1))} {Sim.F(F(2))} {Sim.F(F(3))} {I(4)},{I(5)},{I(6)},{I(7)}"); return null; },
            ["DRAW_CHECKPOINT"] = () => { Sim.Draw($"checkpoint {Sim.F(F(0))} {Sim.F(F(1))} {Sim.F(F(2))} r={Sim.F(F(3))} {I(4)},{I(5)},{I(6)}"); return null; },
            ["DRAW_CHECKPOINT_WITH_ALPHA"] = () => { Sim.Draw($"checkpoint {Sim.F(F(0))} {Sim.F(F(1))} {Sim.F(F(2))} r={Sim.F(F(3))} {I(4)},{I(5)},{I(6)},{I(7)}"); return 0; },
            ["CREATE_CHECKPOINT"] = () => { Sim.Checkpoints[++Sim.NextCheckpoint] = $"checkpoint {Sim.F(F(1))} {Sim.F(F(2))} {Sim.F(F(3))} r={Sim.F(F(7))} type={I(0)}"; return Sim.NextCheckpoint; },
            ["DELETE_CHECKPOINT"] = () => Sim.Checkpoints.Remove(I(0)),
            ["DESTROY_ALL_CAMS"] = () => { foreach (var c in Sim.Cameras.ToList()) c.Delete(); return null; },
            ["POINT_CAM_AT_COORD"] = () => { var c = C(0); if (c != null) { c.pointAtCoord = P3(1); c.pointAt = null; } return null; },
            ["POINT_CAM_AT_VEHICLE"] = () => { var c = C(0); if (c != null) { c.pointAt = V(1); c.pointAtCoord = null; } return null; },
            ["UNPOINT_CAM"] = () => { var c = C(0); if (c != null) { c.pointAt = null; c.pointAtCoord = null; } return null; },
            ["CREATE_OBJECT"] = () => { var m = new Model(I(0)); Out(4, new GTA.Object(m, P3(1))); return null; },
            ["SET_OBJECT_LIGHTS"] = () => { if (E(0) is GTA.Object o) o.lights = B(1); return null; },
            ["SET_OBJECT_ROTATION"] = () => { if (E(0) is GTA.Object o) o.Rotation = P3(1); return null; },
            ["SET_OBJECT_HEADING"] = () => { if (E(0) is GTA.Object o) o.Heading = F(1); return null; },
            ["GET_OBJECT_HEADING"] = () => { if (E(0) is GTA.Object o) Out(1, o.Heading); return null; },
            ["SET_CAR_COLLISION"] = () => { if (E(0) is @base.Object o) o.collision = B(1); return null; },
            ["SET_CHAR_COLLISION"] = () => { if (E(0) is @base.Object o) o.collision = B(1); return null; },
            ["SET_CHAR_GET_OUT_UPSIDE_DOWN_CAR"] = () => Flag("get_out_upside_down_" + I(0), B(1)),
            ["SET_CHAR_WILL_DO_DRIVEBYS"] = () => Flag("drivebys_" + I(0), B(1)),
            ["TASK_CAR_TEMP_ACTION"] = () => Flag("car_temp_action_" + I(1), I(2)),
            ["TURN_OFF_VEHICLE_EXTRA"] = () => { var e = V(0)?.Extras(I(1)); if (e != null) e.Enabled = !B(2); return null; },
            ["IS_CAR_IN_WATER"] = () => false,
            ["IS_CAR_UPSIDEDOWN"] = () => V(0) is Vehicle v && !v.isOnAllWheels,
            ["IS_CAR_ON_SCREEN"] = () => V(0) is Vehicle v && v.visible && Game.CurrentCamera.isSphereVisible(v.pos, 3),
            ["GET_DISPLAY_NAME_FROM_VEHICLE_MODEL"] = () => new Model(I(0)).IsVehicle ? new Model(I(0)).Name : "CARNOTFOUND",
            // Car recordings: the slot table in the image says what is loaded.
            ["REQUEST_CAR_RECORDING"] = () => null,
            ["HAS_CAR_RECORDING_BEEN_LOADED"] = () => Playback.Loaded(I(0)),
            ["GET_TOTAL_DURATION_OF_CAR_RECORDING"] = () => Playback.Duration(I(0)),
            ["START_PLAYBACK_RECORDED_CAR"] = () => Playback.Start(V(0), I(1), false, false),
            ["START_PLAYBACK_RECORDED_CAR_LOOPED"] = () => Playback.Start(V(0), I(1), true, false),
            ["START_PLAYBACK_RECORDED_CAR_USING_AI"] = () => Playback.Start(V(0), I(1), false, true),
            ["STOP_PLAYBACK_RECORDED_CAR"] = () => Playback.Stop(V(0)),
            ["PAUSE_PLAYBACK_RECORDED_CAR"] = () => { if (V(0)?.playback is Playback p) p.Paused = true; return null; },
            ["UNPAUSE_PLAYBACK_RECORDED_CAR"] = () => { if (V(0)?.playback is Playback p) p.Paused = false; return null; },
            ["SKIP_TIME_IN_PLAYBACK_RECORDED_CAR"] = () => { V(0)?.playback?.Skip(F(1)); return null; },
            ["SET_PLAYBACK_SPEED"] = () => { if (V(0)?.playback is Playback p) p.Speed = F(1); return null; },
            ["CHANGE_PLAYBACK_TO_USE_AI"] = () => { if (V(0)?.playback is Playback p) p.AI = true; return null; },
            ["IS_PLAYBACK_GOING_ON_FOR_CAR"] = () => V(0)?.playback != null,
            ["GET_CURRENT_PLAYBACK_NUMBER_FOR_CAR"] = () => V(0)?.playback?.Slot ?? -1,
            ["FIND_POSITION_IN_RECORDING"] = () => V(0)?.playback?.Position ?? 0f,
            ["SET_RECORDING_TO_POINT_NEAREST_TO_COORS"] = () => { V(0)?.playback?.Nearest(P3(2)); return null; },
        };

        static object Flag(string name, object v) { Sim.Flags[name] = v; return null; }

        internal static object Call(string name, Parameter[] args)
        {
            A = args.Select(a => a?.value).ToArray();
            if (Table.TryGetValue(name.ToUpperInvariant(), out var f)) return f();
            Console.Error.WriteLine("stand-in: unknown native " + name);
            return null;
        }
    }
}
