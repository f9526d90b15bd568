// Plain stand-in for the game's script hook (not the game): Game, World, Script and small helpers.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace GTA
{
    public static class Game
    {
        public static Player LocalPlayer => Sim.Player;
        public static string InstallFolder => Sim.InstallFolder;
        /// <summary>
        /// A fixed version in this stub, whereas the script hook reports the build of the game that
        /// is running.
        /// </summary>
        public static GameVersion Version => GameVersion.Version1_0_6_0;
        public static GameEpisode CurrentEpisode => GameEpisode.GTAIV;
        /// <summary>
        /// A fixed 1280x720 in this stub, whereas the script hook returns the game's actual screen
        /// resolution.
        /// </summary>
        public static Size Resolution => new Size(1280, 720);
        public static float TimeScale { get; set; } = 1;
        public static GameConsole Console { get; } = new GameConsole();
        public static MouseState Mouse { get; } = new MouseState();

        public static bool Exists(@base.Object o) => !(o is null) && o.Alive;
        public static bool Exists(Camera c) => !(c is null) && c.Alive;
        public static bool Exists(Blip b) => !(b is null) && b.Alive;
        public static int GenerateHash(string name) => (int)GameProcess.Image.Hash(name);
        public static bool isKeyPressed(Keys key) => Sim.KeysDown.Contains(key);
        /// <summary>
        /// Only MoveDown is recognised here, read from the S key, and every other game key reads as
        /// not pressed; the script hook instead checks the game's own bound controls for each key.
        /// </summary>
        public static bool isGameKeyPressed(GameKey key) => key == GameKey.MoveDown && Sim.KeysDown.Contains(Keys.S);
        public static void DisplayText(string text) { Sim.DisplayText = text; Sim.DisplayUntil = Sim.Time + 2000; }
        /// <summary>
        /// Pause and Unpause only set a flag in this stub; the script hook pauses and resumes the
        /// running game.
        /// </summary>
        public static void Pause() => Sim.Paused = true;
        public static void Unpause() => Sim.Paused = false;

        // Outside a script camera: the game's own camera behind the player.
        public static Camera CurrentCamera
        {
            get
            {
                var c = Sim.Cameras.FirstOrDefault(x => x.isActive);
                if (c != null) return c;
                var p = Sim.Player.Character;
                Sim.GameCam.Heading = p.Heading;
                Sim.GameCam.Position = p.Position - Helper.HeadingToDirection(p.Heading) * 6 + new Vector3(0, 0, 2);
                return Sim.GameCam;
            }
        }
    }

    public class GameConsole
    {
        internal GameConsole() { }
        public void Print(object text) => Sim.Print(Convert.ToString(text));
    }

    public class MouseState
    {
        internal MouseState() { }
        public bool isButtonDown(MouseButtons b) => Sim.MouseDown.Contains(b);
        public PointF Movement => Sim.MouseMove;
    }

    public static class World
    {
        public static Vehicle CreateVehicle(Model model, Vector3 position) => model.IsVehicle ? new Vehicle(model, position) : null;
        public static Vehicle CreateVehicle(Vector3 position) => new Vehicle(new Model(new[] { "ADMIRAL", "SULTAN", "INFERNUS", "BANSHEE", "TAXI" }[Sim.Rnd.Next(5)]), position);
        public static Vehicle GetClosestVehicle(Vector3 position, float radius) =>
            Sim.Vehicles.Where(v => v.pos.DistanceTo(position) <= radius).OrderBy(v => v.pos.DistanceTo(position)).FirstOrDefault();
        public static Vehicle[] GetAllVehicles() => Sim.Vehicles.ToArray();
        public static Ped[] GetAllPeds() => Sim.Peds.ToArray();
        public static Object[] GetAllObjects() => Sim.Objects.ToArray();
    }

    public delegate void ConsoleCommandDelegate(ParameterCollection parameters);
    public delegate void KeyEventHandler(object sender, KeyEventArgs e);
    public delegate void ConsoleEventHandler(object sender, ConsoleEventArgs e);
    public delegate void GraphicsEventHandler(object sender, GraphicsEventArgs e);

    public class KeyEventArgs : EventArgs
    {
        internal KeyEventArgs(Keys key) { Key = key; }
        public Keys Key { get; }
    }

    public class ConsoleEventArgs : EventArgs
    {
        internal ConsoleEventArgs(string command, ParameterCollection p) { Command = command; Parameters = p; }
        internal string Command { get; }
        internal ParameterCollection Parameters { get; }
    }

    public class GraphicsEventArgs : EventArgs
    {
        internal GraphicsEventArgs() { }
        public Graphics Graphics { get; } = new Graphics();
    }

    public class Graphics
    {
        internal Graphics() { }
        public void DrawText(string text, float x, float y) => Sim.Draw($"draw {Sim.F(x)} {Sim.F(y)} {text}");
    }

    public class ParameterCollection
    {
        readonly List<string> items;
        public ParameterCollection(params object[] parameters)
        {
            items = (parameters ?? new object[0]).Select(p => Convert.ToString(p, CultureInfo.InvariantCulture)).ToList();
        }
        public int Count => items.Count;
        public string this[int index] => items[index];
    }

    public class Script
    {
        internal readonly Dictionary<string, ConsoleCommandDelegate> Commands = new Dictionary<string, ConsoleCommandDelegate>(StringComparer.OrdinalIgnoreCase);

        public event EventHandler Tick;
        public event KeyEventHandler KeyDown;
        public event ConsoleEventHandler ConsoleCommand;
        public event GraphicsEventHandler PerFrameDrawing;

        public Player Player => Sim.Player;
        public void BindConsoleCommand(string command, ConsoleCommandDelegate method) => Commands[command] = method;

        internal void RaiseTick() => Sim.Invoke(Tick, this, EventArgs.Empty);
        internal void RaiseKeyDown(Keys k) => Sim.Invoke(KeyDown, this, new KeyEventArgs(k));
        internal void RaiseConsoleCommand(string c, ParameterCollection p) => Sim.Invoke(ConsoleCommand, this, new ConsoleEventArgs(c, p));
        internal void RaisePerFrameDrawing() => Sim.Invoke(PerFrameDrawing, this, new GraphicsEventArgs());
    }

    public class Timer
    {
        /// <summary>
        /// The interval is ignored and Start and Stop do nothing, so this stub's timer never fires;
        /// the script hook's timer raises a tick each time the interval elapses.
        /// </summary>
        public Timer(int interval) { }
        public void Start() { }
        public void Stop() { }
    }

    // ini files: [category] then name=value lines; names and categories case-insensitive.
    public class SettingsFile : IDisposable
    {
        readonly string path;
        readonly List<KeyValuePair<string, List<KeyValuePair<string, string>>>> cats = new List<KeyValuePair<string, List<KeyValuePair<string, string>>>>();

        SettingsFile(string path) { this.path = path; }
        public static SettingsFile Open(string path) => new SettingsFile(Sim.Path(path));

        public void Load()
        {
            cats.Clear();
            if (!File.Exists(path)) return;
            List<KeyValuePair<string, string>> cur = Cat("", true);
            foreach (var raw in File.ReadAllLines(path))
            {
                var line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]")) cur = Cat(line.Substring(1, line.Length - 2).Trim(), true);
                else if (line.Contains("=") && !line.StartsWith(";") && !line.StartsWith("#"))
                {
                    int i = line.IndexOf('=');
                    cur.Add(new KeyValuePair<string, string>(line.Substring(0, i).Trim(), line.Substring(i + 1).Trim()));
                }
            }
        }

        public void Save()
        {
            var lines = new List<string>();
            foreach (var c in cats)
            {
                if (c.Key == "" && c.Value.Count == 0) continue;
                if (c.Key != "") lines.Add("[" + c.Key + "]");
                lines.AddRange(c.Value.Select(v => v.Key + "=" + v.Value));
                lines.Add("");
            }
            File.WriteAllLines(path, lines);
        }

        public void Dispose() { }

        List<KeyValuePair<string, string>> Cat(string name, bool create)
        {
            foreach (var c in cats) if (string.Equals(c.Key, name, StringComparison.OrdinalIgnoreCase)) return c.Value;
            if (!create) return null;
            var l = new List<KeyValuePair<string, string>>();
            cats.Add(new KeyValuePair<string, List<KeyValuePair<string, string>>>(name, l));
            return l;
        }

        string Get(string name, string category)
        {
            var c = Cat(category, false);
            if (c == null) return null;
            foreach (var v in c) if (string.Equals(v.Key, name, StringComparison.OrdinalIgnoreCase)) return v.Value;
            return null;
        }

        public void SetValue(string name, string category, object value)
        {
            var c = Cat(category, true);
            string s = value is Vector3 v ? Sim.F(v.X) + "," + Sim.F(v.Y) + "," + Sim.F(v.Z) : Convert.ToString(value, CultureInfo.InvariantCulture);
            int i = c.FindIndex(x => string.Equals(x.Key, name, StringComparison.OrdinalIgnoreCase));
            if (i >= 0) c[i] = new KeyValuePair<string, string>(c[i].Key, s);
            else c.Add(new KeyValuePair<string, string>(name, s));
        }

        public string GetValueString(string name, string category, string defaultValue) => Get(name, category) ?? defaultValue;
        public float GetValueFloat(string name, string category, float defaultValue) =>
            float.TryParse(Get(name, category), NumberStyles.Float, CultureInfo.InvariantCulture, out var f) ? f : defaultValue;
        public int GetValueInteger(string name, string category, int defaultValue) =>
            int.TryParse(Get(name, category), NumberStyles.Integer, CultureInfo.InvariantCulture, out var i) ? i : defaultValue;
        public bool GetValueBool(string name, string category, bool defaultValue)
        {
            var s = Get(name, category);
            if (s == null) return defaultValue;
            if (bool.TryParse(s, out var b)) return b;
            return int.TryParse(s, out var i) ? i != 0 : defaultValue;
        }
        public Keys GetValueKey(string name, string category, Keys defaultValue) =>
            Enum.TryParse(Get(name, category), true, out Keys k) ? k : defaultValue;
        public Vector3 GetValueVector3(string name, string category, Vector3 defaultValue)
        {
            var p = (Get(name, category) ?? "").Split(',');
            if (p.Length != 3) return defaultValue;
            float[] f = new float[3];
            for (int i = 0; i < 3; i++) if (!float.TryParse(p[i], NumberStyles.Float, CultureInfo.InvariantCulture, out f[i])) return defaultValue;
            return new Vector3(f[0], f[1], f[2]);
        }
        public string[] GetValueNames(string category) => (Cat(category, false) ?? new List<KeyValuePair<string, string>>()).Select(v => v.Key).ToArray();
        public string[] GetCategoryNames() => cats.Where(c => c.Key != "").Select(c => c.Key).ToArray();
    }
}
