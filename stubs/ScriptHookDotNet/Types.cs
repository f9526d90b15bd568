// Plain stand-in for the game's script hook (not the game): vectors, models, enums and helpers.
using System;
using System.Collections.Generic;

namespace GTA
{
    /// <summary>
    /// Supplies the vectors, models, enums and helpers that scripts use, with flat ground and a
    /// short fixed model list standing in for the game's data.
    /// </summary>
    public enum GameVersion
    {
        Version1_0_4_0 = 1040, Version1_0_6_0 = 1060, Version1_0_7_0 = 1070, Version1_1_2_0 = 1120,
        v1_0_6_0 = 1060, v1_0_7_0 = 1070, v1_1_2_0 = 1120
    }
    public enum GameEpisode { GTAIV, TLAD, TBOGT }
    public enum GameKey { MoveDown }
    public enum VehicleSeat { None = -3, AnyPassenger = -2, Driver = -1, RightFront = 0 }
    public enum PedComponent { Head, UpperBody, LowerBody, Suse, Hands, Feet, Hair }
    public enum BlipColor { White, Red, Green, Cyan, Yellow, Purple, Orange, Pink }
    public enum BlipIcon { Misc_Destination = 8 }

    public struct Vector2
    {
        public float X, Y;
        public Vector2(float x, float y) { X = x; Y = y; }
        public override string ToString() => $"X:{X} Y:{Y}";
    }

    public struct Vector4
    {
        public float X, Y, Z, W;
        public Vector4(float x, float y, float z, float w) { X = x; Y = y; Z = z; W = w; }
    }

    public struct Vector3
    {
        public float X, Y, Z;
        public Vector3(float x, float y, float z) { X = x; Y = y; Z = z; }
        public float DistanceTo(Vector3 v) => (float)Math.Sqrt((X - v.X) * (X - v.X) + (Y - v.Y) * (Y - v.Y) + (Z - v.Z) * (Z - v.Z));
        public float DistanceTo2D(Vector3 v) => (float)Math.Sqrt((X - v.X) * (X - v.X) + (Y - v.Y) * (Y - v.Y));
        // The stand-in's ground is flat at height 0.
        public Vector3 ToGround() => new Vector3(X, Y, 0);
        public Vector3 Around(float distance)
        {
            // The angle comes from Sim.Rnd, so after each reset the same sequence of points comes
            // back.
            double a = Sim.Rnd.NextDouble() * Math.PI * 2;
            return new Vector3(X + (float)Math.Cos(a) * distance, Y + (float)Math.Sin(a) * distance, Z);
        }
        public static Vector3 operator +(Vector3 a, Vector3 b) => new Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3 operator -(Vector3 a, Vector3 b) => new Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3 operator -(Vector3 a) => new Vector3(-a.X, -a.Y, -a.Z);
        public static Vector3 operator *(Vector3 a, float f) => new Vector3(a.X * f, a.Y * f, a.Z * f);
        public static Vector3 operator *(float f, Vector3 a) => a * f;
        public static Vector3 operator /(Vector3 a, float f) => new Vector3(a.X / f, a.Y / f, a.Z / f);
        public static bool operator ==(Vector3 a, Vector3 b) => a.X == b.X && a.Y == b.Y && a.Z == b.Z;
        public static bool operator !=(Vector3 a, Vector3 b) => !(a == b);
        public override bool Equals(object o) => o is Vector3 v && v == this;
        public override int GetHashCode() => X.GetHashCode() ^ Y.GetHashCode() ^ Z.GetHashCode();
        public override string ToString() => $"X:{X} Y:{Y} Z:{Z}";
    }

    public struct Matrix { }

    public struct Model
    {
        // Models the stand-in knows (vehicles: those with a handling entry): name -> kind (c car, b bike, o boat, p ped, x object).
        static readonly Dictionary<int, string> Kinds = new Dictionary<int, string>();
        internal static readonly Dictionary<int, string> Names = new Dictionary<int, string>();
        static Model()
        {
            foreach (var s in ("ADMIRAL c,SULTAN c,INFERNUS c,BANSHEE c,TAXI c,PCJ b,PLAYER p,IG_NIKO p,IG_LUIS p,IG_JOHNNY p,M_Y_MULTIPLAYER p,F_Y_MULTIPLAYER p,M_Y_GMAF_HI_01 p,IG_JACOB p,IG_ROMAN p,IG_BRUCIE p," +
                "MARKER x,MARKER2 x,MYTAG_A x,MYTAG_B x,MYTAG_D x").Split(','))
            {
                var p = s.Split(' ');
                int h = Game.GenerateHash(p[0]);
                Kinds[h] = p[1]; Names[h] = p[0];
            }
        }
        public int Hash;
        public Model(int hash) { Hash = hash; }
        public Model(string name) { Hash = Game.GenerateHash(name); }
        public static implicit operator Model(int hash) => new Model(hash);
        public static implicit operator Model(string name) => new Model(name);
        public static bool operator ==(Model a, Model b) => a.Hash == b.Hash;
        public static bool operator !=(Model a, Model b) => a.Hash != b.Hash;
        public override bool Equals(object o) => o is Model m && m.Hash == Hash;
        public override int GetHashCode() => Hash;
        string Kind => Kinds.TryGetValue(Hash, out var k) ? k : "";
        public bool isCar => Kind == "c";
        public bool isBike => Kind == "b";
        public bool isBoat => Kind == "o";
        public bool IsPed => Kind == "p";
        public bool IsVehicle => Kind == "c" || Kind == "b" || Kind == "o";
        /// <summary>
        /// Only the names listed above are valid in this stub, unlike the game, which accepts any
        /// model it ships with.
        /// </summary>
        public bool IsValid => Kind != "";
        /// <summary>
        /// Each kind gets one fixed size in this stub, where the game gives each model its own
        /// bounds.
        /// </summary>
        public Vector3 GetDimensions() => IsVehicle ? new Vector3(2f, 4.5f, 1.5f) : IsPed ? new Vector3(0.6f, 0.6f, 1.8f) : new Vector3(1f, 1f, 1f);
        internal string Name => Names.TryGetValue(Hash, out var n) ? n : "";
        public override string ToString() => Hash.ToString();
    }

    public static class Helper
    {
        public static Vector3 HeadingToDirection(float heading)
        {
            double h = heading * Math.PI / 180;
            return new Vector3((float)-Math.Sin(h), (float)Math.Cos(h), 0);
        }
        public static Vector3 DirectionToRotation(Vector3 d)
        {
            double len = Math.Sqrt(d.X * d.X + d.Y * d.Y);
            return new Vector3((float)(Math.Atan2(d.Z, len) * 180 / Math.PI), 0, (float)(Math.Atan2(-d.X, d.Y) * 180 / Math.PI));
        }
        public static float RadianToDegree(float radian) => (float)(radian * 180 / Math.PI);
    }
}

namespace GTA.@base
{
    public interface iAddressableObject { int MemoryAddress { get; } }
    public interface iHandleObject { int Handle { get; } }
    public class iBaseObject { }

    // Base of every thing in the stand-in's world; Exists says whether it is still there.
    public partial class Object : iBaseObject
    {
        internal bool Alive = true;
    }
}
