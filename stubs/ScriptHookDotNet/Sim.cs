// Plain stand-in for the game (not the game): the small world, its clock, input, screen and
// car-recording playback. The host (GameHost) drives it frame by frame.
using System;
using System.Collections.Generic;
using PointF = System.Drawing.PointF;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using GameProcess;

namespace GTA
{
    /// <summary>
    /// Holds one shared static world that the host resets and then steps frame by frame, and Reset
    /// must come before the first Frame, since moving reads Player. Reset removes the old things,
    /// zeroes the image's recording slot table and puts the player in a SULTAN at the origin, with
    /// the clock at 0 and the random seed at 1, so each run starts the same way. Frame adds 33 ms
    /// to the clock and raises key and tick events on the scripts; while paused these are skipped
    /// unless the script_pausable flag is false. It then moves cars from the held keys or their
    /// playback, draws, and keeps the lines in LastScreen. A handler's exception is printed rather
    /// than ending the frame, and several natives registered here store what they receive in Flags.
    /// Playback places a car between the two 32-byte recorded frames around its position.
    /// </summary>
    internal static class Sim
    {
        internal const int Step = 33;   // ms of game time per frame
        internal static int Time;
        internal static Random Rnd = new Random(1);
        internal static string InstallFolder = "";
        internal static Player Player;
        internal static readonly List<Vehicle> Vehicles = new List<Vehicle>();
        internal static readonly List<Ped> Peds = new List<Ped>();
        internal static readonly List<Object> Objects = new List<Object>();
        internal static readonly List<Blip> Blips = new List<Blip>();
        internal static readonly List<Camera> Cameras = new List<Camera>();
        internal static Camera GameCam;
        internal static readonly List<Script> Scripts = new List<Script>();
        internal static readonly HashSet<Keys> KeysDown = new HashSet<Keys>();
        internal static readonly HashSet<MouseButtons> MouseDown = new HashSet<MouseButtons>();
        internal static PointF MouseMove;
        internal static int Wheel;
        internal static List<string> Screen = new List<string>(), LastScreen = new List<string>();
        internal static string DisplayText;
        internal static int DisplayUntil;
        internal static readonly Dictionary<int, string> Checkpoints = new Dictionary<int, string>();
        internal static int NextCheckpoint;
        internal static readonly Dictionary<string, object> Flags = new Dictionary<string, object>();
        internal static string Timecycle, Sound, TextColour = "255,255,255,255";
        internal static float TextScale = 0.3f;
        internal static bool Paused;
        internal static StringBuilder Output = new StringBuilder();

        internal static string F(float f) => f.ToString("0.###", CultureInfo.InvariantCulture);
        internal static string Path(string p) => p.Replace('\\', '/');
        internal static void Draw(string line) => Screen.Add(line);

        internal static void Print(string s)
        {
            System.Console.WriteLine(s);
            Output.AppendLine(s);
        }

        // Runs each handler on its own, printing what it throws as the game's console would.
        internal static void Invoke(Delegate d, object sender, EventArgs e)
        {
            if (d == null) return;
            foreach (var h in d.GetInvocationList())
                Guard(h.Method.DeclaringType?.Name + "." + h.Method.Name, () => h.DynamicInvoke(sender, e));
        }

        internal static void Guard(string what, Action a)
        {
            try { a(); }
            catch (Exception ex)
            {
                while (ex is TargetInvocationException && ex.InnerException != null) ex = ex.InnerException;
                Print("Error in " + what + ": " + ex);
            }
        }

        /// <summary>A fresh world: the player sitting in a car, the clock at 0, no slots in use.</summary>
        internal static unsafe void Reset(string installFolder)
        {
            Image.Map();
            foreach (var v in Vehicles.ToList()) v.Remove();
            foreach (var p in Peds.ToList()) { p.Remove(); Image.Free(p.address); }
            foreach (var o in Objects.ToList()) { o.Remove(); Image.Free(o.address); }
            foreach (var c in Cameras.ToList()) c.Delete();   // a camera kept by the mod no longer exists
            Peds.Clear(); Objects.Clear(); Blips.Clear(); Cameras.Clear(); Scripts.Clear();
            Checkpoints.Clear(); Flags.Clear(); KeysDown.Clear(); MouseDown.Clear();
            for (int i = 0; i < Image.SlotCount * 16; i++) ((byte*)(Image.Base + Image.RecordingSlots))[i] = 0;
            Ped.ResetHandles(); Object.ResetHandles();
            Time = 0; Rnd = new Random(1); Wheel = 0; MouseMove = PointF.Empty; NextCheckpoint = 0;
            Screen = new List<string>(); LastScreen = new List<string>();
            DisplayText = null; Timecycle = null; Sound = null; Paused = false; TextScale = 0.3f; TextColour = "255,255,255,255";
            Game.TimeScale = 1;
            Output = new StringBuilder();
            InstallFolder = installFolder.TrimEnd('/', '\\');
            var car = new Vehicle(new Model("SULTAN"), new Vector3(0, 0, 0));
            Player = new Player(new Ped(new Model("PLAYER"), car.pos));
            Player.Character.WarpIntoVehicle(car, VehicleSeat.Driver);
            Player.Character.required = car.required = true;
            GameCam = new Camera();
            Cameras.Clear();
            RegisterMemBiterNatives();
        }

        /// <summary>One frame: key events, Tick, the world moves, drawing; the screen is kept.</summary>
        internal static void Frame(IList<Keys> pressed)
        {
            Time += Step;
            Screen = new List<string>();
            // While paused, scripts run only if they asked not to be paused.
            bool run = !Paused || false.Equals(Flags.TryGetValue("script_pausable", out var p) ? p : null);
            if (run) foreach (var k in pressed) foreach (var s in Scripts.ToList()) s.RaiseKeyDown(k);
            if (run) foreach (var s in Scripts.ToList()) s.RaiseTick();
            if (!Paused) Move(Step / 1000f * Game.TimeScale);
            foreach (var s in Scripts.ToList()) s.RaisePerFrameDrawing();
            if (DisplayText != null && Time <= DisplayUntil) Screen.Add("display " + DisplayText);
            Screen.AddRange(Checkpoints.Values);
            LastScreen = Screen;
            Wheel = 0; MouseMove = PointF.Empty;
        }

        static unsafe void Move(float dt)
        {
            var me = Player.Character;
            bool w = KeysDown.Contains(Keys.W), s = KeysDown.Contains(Keys.S);
            int turn = (KeysDown.Contains(Keys.A) ? 1 : 0) - (KeysDown.Contains(Keys.D) ? 1 : 0);
            foreach (var v in Vehicles.ToList())
            {
                if (v.playback != null) { v.playback.Advance(dt * 1000); continue; }
                if (v.frozen) continue;
                if (v == me.vehicle && Player.CanControlCharacter)
                {
                    if (w) v.speed += 8 * dt;
                    else if (s) v.speed = Math.Max(-10, v.speed - 15 * dt);
                    else v.speed -= Math.Sign(v.speed) * Math.Min(Math.Abs(v.speed), 2 * dt);
                    v.heading += turn * 60 * dt;
                    *(float*)(v.address + 0x10CC) = s ? 1 : 0;   // brake pedal and steering of the driven car
                    *(float*)(v.address + 0x10D8) = turn * 0.5f;
                }
                v.pos += v.Forward * v.speed * dt;
            }
            if (me.vehicle == null && Player.CanControlCharacter && !me.frozen)
            {
                me.heading += turn * 90 * dt;
                me.pos += me.Forward * ((w ? 5 : 0) - (s ? 3 : 0)) * dt;
            }
            foreach (var v in Vehicles)
                *(float*)(v.address + 0x10E4) = 0.2f + Math.Min(Math.Abs(v.speed) / 40, 0.8f);
            foreach (var p in Peds)
            {
                if (p.vehicle != null) { p.pos = p.vehicle.pos; p.heading = p.vehicle.heading; }
                else if (p.attachedTo != null && p.attachedTo.Alive) p.pos = p.attachedTo.pos + p.attachedTo.Forward * p.attachOffset.Y + Helper.HeadingToDirection(p.attachedTo.heading - 90) * p.attachOffset.X + new Vector3(0, 0, p.attachOffset.Z);
            }
            foreach (var c in Cameras)
            {
                Vector3? t = c.pointAt != null && c.pointAt.Alive ? c.pointAt.pos : c.pointAtCoord;
                if (t.HasValue) c.Direction = t.Value - c.Position;
            }
        }

        static readonly Dictionary<uint, NativeHandler> memBiter = new Dictionary<uint, NativeHandler>();

        // Natives that MemBiter calls by hash through the game's native table.
        static unsafe void RegisterMemBiterNatives()
        {
            if (memBiter.Count > 0) return;
            NativeHandler fov(string name) => c => Flags[name] = ((float*)(c + 8))[0];
            memBiter[1431955472] = c => Flags["fov_channel_script"] = ((int*)(c + 8))[0];
            memBiter[1772434737] = fov("car_fov_max");
            memBiter[678903955] = fov("car_fov_min");
            memBiter[118142940] = fov("car_fov_start_speed");
            memBiter[1397740750] = fov("car_fov_rate");
            memBiter[3489415208] = c => { int* a = (int*)(c + 8); Flags["ptfx_tint_" + a[0]] = $"{a[1]},{a[2]},{a[3]},{a[4]}"; };
            memBiter[3036455417] = c => { int* a = (int*)(c + 8); float* f = (float*)(c + 8); Flags["force_" + a[0]] = $"{F(f[2])},{F(f[3])},{F(f[4])}"; };
            memBiter[2071143520] = c =>
            {
                float* f = (float*)(c + 8);
                (ByHandle(((int*)(c + 8))[0]) as Vehicle)?.playback?.Nearest(new Vector3(f[1], f[2], f[3]));
            };
            memBiter[1595939267] = c =>
            {
                int* a = (int*)(c + 8); float* f = (float*)(c + 8);
                if (ByHandle(a[0]) is Ped p && ByHandle(a[1]) is Vehicle v) { p.Leave(); p.attachedTo = v; p.attachOffset = new Vector3(f[4], f[5], f[6]); }
            };
            memBiter[1882173163] = c => InSphere(c, o => o.visible = ((int*)(c + 8))[5] != 0);
            memBiter[2281975239] = c => InSphere(c, o => o.collision = ((int*)(c + 8))[5] != 0);
            foreach (var n in memBiter) Natives.Register(n.Key, n.Value);
        }

        static unsafe void InSphere(IntPtr c, Action<@base.Object> act)
        {
            float* f = (float*)(c + 8);
            int model = ((int*)(c + 8))[4];
            var at = new Vector3(f[0], f[1], f[2]);
            foreach (var o in All().Where(o => o.model.Hash == model && o.pos.DistanceTo(at) <= f[3]).ToList()) act(o);
        }

        static IEnumerable<@base.Object> All() => Vehicles.Cast<@base.Object>().Concat(Peds).Concat(Objects);
        internal static @base.Object ByHandle(int h) => All().FirstOrDefault(o => o.handle == h);
    }

    /// <summary>A car following a recording from the image's slot table (+4 frames, +8 size, +0xC status).</summary>
    internal unsafe class Playback
    {
        internal readonly Vehicle Car;
        internal readonly int Slot;
        internal bool Looped, AI, Paused;
        internal float Speed = 1, Position;

        Playback(Vehicle car, int slot) { Car = car; Slot = slot; }

        static int* Entry(int slot) => (int*)(Image.Base + Image.RecordingSlots + slot * 16);
        static int Count(int slot) => slot >= 0 && slot < Image.SlotCount && Entry(slot)[3] >= 1 && Entry(slot)[1] != 0 ? Entry(slot)[2] / 32 : 0;
        static byte* Frame(int slot, int i) => (byte*)Entry(slot)[1] + i * 32;
        static float TimeOf(int slot, int i) => *(int*)Frame(slot, i);
        static Vector3 PosOf(int slot, int i) { float* f = (float*)(Frame(slot, i) + 20); return new Vector3(f[0], f[1], f[2]); }

        internal static bool Loaded(int slot) => Count(slot) > 0;
        internal static float Duration(int slot) => Loaded(slot) ? TimeOf(slot, Count(slot) - 1) : 0;

        internal static object Start(Vehicle car, int slot, bool looped, bool ai)
        {
            if (car == null || !Loaded(slot)) return null;
            Stop(car);
            car.playback = new Playback(car, slot) { Looped = looped, AI = ai };
            Entry(slot)[3]++;
            car.playback.Place();
            return null;
        }

        internal static object Stop(Vehicle car)
        {
            var p = car?.playback;
            if (p == null) return null;
            car.playback = null;
            if (Entry(p.Slot)[3] > 1) Entry(p.Slot)[3]--;
            return null;
        }

        internal void Advance(float ms)
        {
            if (!Loaded(Slot)) { Stop(Car); return; }
            if (Paused) return;
            Position += ms * Speed;
            float end = Duration(Slot);
            if (Position > end)
            {
                if (Looped && end > 0) Position %= end;
                else { Position = end; Place(); Car.speed = 0; Stop(Car); return; }
            }
            Place();
        }

        internal void Skip(float ms)
        {
            Position = Math.Max(0, Math.Min(Duration(Slot), Position + ms));
            Place();
        }

        internal void Nearest(Vector3 at)
        {
            int n = Count(Slot), best = 0;
            for (int i = 1; i < n; i++) if (PosOf(Slot, i).DistanceTo(at) < PosOf(Slot, best).DistanceTo(at)) best = i;
            if (n > 0) { Position = TimeOf(Slot, best); Place(); }
        }

        // Puts the car between the two frames around Position, facing the recorded top vector.
        void Place()
        {
            int n = Count(Slot), i = 0;
            if (n == 0) return;
            while (i < n - 2 && TimeOf(Slot, i + 1) <= Position) i++;
            int j = Math.Min(i + 1, n - 1);
            float t0 = TimeOf(Slot, i), t1 = TimeOf(Slot, j);
            float k = t1 > t0 ? Math.Max(0, Math.Min(1, (Position - t0) / (t1 - t0))) : 0;
            Vector3 a = PosOf(Slot, i), b = PosOf(Slot, j);
            Car.pos = a + (b - a) * k;
            sbyte* top = (sbyte*)(Frame(Slot, i) + 13);
            if (top[0] != 0 || top[1] != 0) Car.heading = (float)(Math.Atan2(-top[0], top[1]) * 180 / Math.PI);
            Car.speed = t1 > t0 ? a.DistanceTo(b) / ((t1 - t0) / 1000) * Speed : 0;
        }
    }
}
