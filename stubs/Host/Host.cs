// Plain stand-in for the game (not the game): loads the mod's scripts\*.net.dll from an install
// folder, creates its GTA.Script classes as the game does and runs frames, driven by input lines.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using GTA;

namespace GameHost
{
    public class Host
    {
        readonly List<Keys> pressed = new List<Keys>();
        static string scriptsFolder;

        public Host(string installFolder)
        {
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            Sim.Reset(Path.GetFullPath(installFolder));
            var data = Path.Combine(Sim.InstallFolder, "pc", "data");
            var names = new List<string>();
            foreach (var c in new[] { "", "1", "2", "3", "4" })
            {
                var f = Path.Combine(data, "timecyclemodifiers" + c + ".dat");
                if (File.Exists(f))
                    names.AddRange(File.ReadAllLines(f).Where(l => l.Trim() != "" && !l.Contains("//")).Select(l => l.Trim().Split(' ')[0]));
            }
            GameProcess.Image.LoadTimecycle(names);
            scriptsFolder = Path.Combine(Sim.InstallFolder, "scripts");
            AppDomain.CurrentDomain.AssemblyResolve -= Resolve;
            AppDomain.CurrentDomain.AssemblyResolve += Resolve;
            if (!Directory.Exists(scriptsFolder)) return;
            foreach (var dll in Directory.GetFiles(scriptsFolder, "*.net.dll").OrderBy(f => f))
            {
                Type[] types;
                try { types = Assembly.LoadFrom(dll).GetTypes(); }
                catch (Exception ex) { Sim.Print("Error loading " + dll + ": " + ex); continue; }
                foreach (var t in types.Where(t => t.IsSubclassOf(typeof(Script)) && !t.IsAbstract))
                    Sim.Guard(t.Name + " constructor", () => Sim.Scripts.Add((Script)Activator.CreateInstance(t)));
            }
        }

        static Assembly Resolve(object sender, ResolveEventArgs e)
        {
            var f = Path.Combine(scriptsFolder ?? "", new AssemblyName(e.Name).Name + ".dll");
            return File.Exists(f) ? Assembly.LoadFrom(f) : null;
        }

        public string Output => Sim.Output.ToString();

        public string Screen() => string.Join(Environment.NewLine, Sim.LastScreen);

        public void Frames(int n)
        {
            for (int i = 0; i < n; i++)
            {
                var k = pressed.ToList();
                pressed.Clear();
                Sim.Frame(k);
            }
        }

        static Keys Key(string name) =>
            name.Length == 1 && char.IsDigit(name[0]) ? Keys.D0 + (name[0] - '0') : (Keys)Enum.Parse(typeof(Keys), name, true);

        /// <summary>One input line: wait N, key K, hold K, release K, mouse B down|up, wheel N, move DX DY, screen, or a console command.</summary>
        public void Line(string line)
        {
            // Input arrives as text lines from standard input rather than from a real keyboard and
            // mouse as in the game; each line either changes held input, runs frames, prints the
            // screen, or goes to the scripts as a console command.
            var w = line.Trim().Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
            if (w.Length == 0) return;
            var keys = w.Length > 1 && new[] { "key", "hold", "release" }.Contains(w[0].ToLowerInvariant()) ? w[1].Split('+').Select(Key).ToList() : null;
            switch (w[0].ToLowerInvariant())
            {
                case "wait": Frames(w.Length > 1 ? int.Parse(w[1]) : 1); return;
                case "key":
                    foreach (var k in keys) Sim.KeysDown.Add(k);
                    pressed.Add(keys.Last());
                    Frames(1);
                    foreach (var k in keys) Sim.KeysDown.Remove(k);
                    return;
                case "hold": foreach (var k in keys) Sim.KeysDown.Add(k); pressed.Add(keys.Last()); return;
                case "release": foreach (var k in keys) Sim.KeysDown.Remove(k); return;
                case "mouse":
                    var b = (MouseButtons)Enum.Parse(typeof(MouseButtons), w[1], true);
                    if (w[2].ToLowerInvariant() == "down") Sim.MouseDown.Add(b); else Sim.MouseDown.Remove(b);
                    return;
                case "wheel": Sim.Wheel = int.Parse(w[1]); Frames(1); return;
                case "move": Sim.MouseMove = new System.Drawing.PointF(float.Parse(w[1]), float.Parse(w[2])); Frames(1); return;
                case "screen": Console.WriteLine("--- screen ---" + Environment.NewLine + Screen() + Environment.NewLine + "---"); return;
                case "quit": return;
            }
            var p = new ParameterCollection(w.Skip(1).ToArray());
            bool bound = false;
            foreach (var s in Sim.Scripts.ToList())
                if (s.Commands.TryGetValue(w[0], out var cmd)) { bound = true; Sim.Guard("console command " + w[0], () => cmd(p)); }
            foreach (var s in Sim.Scripts.ToList()) s.RaiseConsoleCommand(w[0], p);
            if (!bound) Sim.Print("Unknown command: " + w[0]);
        }

        public static int Main(string[] args)
        {
            var host = new Host(args.Length > 0 ? args[0] : ".");
            string line;
            while ((line = Console.ReadLine()) != null && line.Trim().ToLowerInvariant() != "quit")
                Sim.Guard("input line", () => host.Line(line));
            return 0;
        }
    }
}
