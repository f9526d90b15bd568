// Plain stand-in for the game's script hook (not the game): the things of the small world.
using System;
using System.Collections.Generic;
using System.Linq;
using GameProcess;

namespace GTA.@base
{
    public partial class Object
    {
        internal int handle, address, matrix;
        internal Vector3 rot;
        internal Model model;
        internal bool visible = true, frozen, collision = true, required;

        // Gives the thing a zeroed block in low memory with a matrix at +0x20 and its type at +0x28.
        internal unsafe void MakeBlock(int block, byte type, Vector3 position)
        {
            address = block;
            matrix = Image.Alloc(0x40);
            *(int*)(address + 0x20) = matrix;
            *(byte*)(address + 0x28) = type;
            pos = position;
            heading = 0;
        }

        // Position and heading live in the matrix (right 0, top 0x10, up 0x20, pos 0x30), which the mod may write too.
        internal unsafe Vector3 pos
        {
            get { float* m = (float*)matrix; return new Vector3(m[12], m[13], m[14]); }
            set { float* m = (float*)matrix; m[12] = value.X; m[13] = value.Y; m[14] = value.Z; }
        }

        internal unsafe float heading
        {
            get { float* m = (float*)matrix; return (float)(Math.Atan2(-m[4], m[5]) * 180 / Math.PI); }
            set
            {
                double h = value * Math.PI / 180;
                float* m = (float*)matrix;
                m[0] = (float)Math.Cos(h); m[1] = (float)Math.Sin(h); m[2] = 0;
                m[4] = (float)-Math.Sin(h); m[5] = (float)Math.Cos(h); m[6] = 0;
                m[8] = 0; m[9] = 0; m[10] = 1;
            }
        }

        internal Vector3 Forward => Helper.HeadingToDirection(heading);

        internal Vector3 Offset(Vector3 world)
        {
            Vector3 d = world - pos, f = Forward;
            return new Vector3(d.X * f.Y - d.Y * f.X, d.X * f.X + d.Y * f.Y, d.Z);
        }

        internal virtual void Remove()
        {
            Alive = false;
            Image.Free(matrix);
        }
    }
}

namespace GTA
{
    public class Vehicle : @base.Object, @base.iAddressableObject, @base.iHandleObject
    {
        internal float speed;
        internal readonly Dictionary<VehicleSeat, Ped> seats = new Dictionary<VehicleSeat, Ped>();
        internal readonly Dictionary<int, VehicleExtra> extras = new Dictionary<int, VehicleExtra>();
        internal Playback playback;
        internal Blip blip;

        internal unsafe Vehicle(Model m, Vector3 position)
        {
            model = m;
            handle = Image.VehiclePool.Add();
            MakeBlock(Image.VehiclePool.Address(handle), 0x9D, position);
            int hi = Math.Max(0, Image.HandlingIndex(m.Name));
            *(byte*)(address + 0x2E) = (byte)Image.ModelIndex((uint)m.Hash, hi);
            int handling = Image.Base + Image.HandlingArray + hi * Image.HandlingEntry;
            *(int*)(address + (m.isBike ? 0x14B4 : m.isBoat ? 0xE18 : 0x1534)) = handling;
            *(int*)(address + 0x1534) = handling;
            EngineHealth = 1000; PetrolTankHealth = 1000; Health = 1000;
            for (int i = 1; i <= 4; i++) extras[i] = new VehicleExtra(i);
            Sim.Vehicles.Add(this);
        }

        public int Handle => handle;
        public int MemoryAddress => address;
        public Vector3 Position { get => pos; set => pos = value; }
        public float Heading { get => heading; set => heading = value; }
        public Vector3 Rotation { get => new Vector3(rot.X, rot.Y, heading); set { rot = value; Heading = value.Z; } }
        public float Speed { get => speed; set => speed = value; }
        public Vector3 Velocity => Forward * speed;
        public Model Model => model;
        public Vector3 GetOffset(Vector3 world) => Offset(world);
        public bool Visible { get => visible; set => visible = value; }
        public bool FreezePosition { get => frozen; set { frozen = value; if (value) speed = 0; } }
        public bool isRequiredForMission { get => required; set => required = value; }
        public bool EngineRunning { get; set; } = true;
        /// <summary>
        /// Worked out from the stored rotation only in this stub, while the real library asks the
        /// game whether the wheels touch the ground.
        /// </summary>
        public bool isOnAllWheels => Math.Abs(rot.Y) < 90 && Math.Abs(rot.X) < 90;
        public int Health { get; set; }
        public unsafe float EngineHealth { get => *(float*)(address + 0x10FC); set => *(float*)(address + 0x10FC) = value; }
        public unsafe float PetrolTankHealth { get => *(float*)(address + 0x1128); set => *(float*)(address + 0x1128) = value; }
        public unsafe float CurrentRPM => *(float*)(address + 0x10E4);
        /// <summary>
        /// The colors are only stored in this stub and never reach the vehicle's memory, unlike the
        /// real library, which reads and sets them in the game.
        /// </summary>
        public ColorIndex Color { get; set; } = 0;
        public ColorIndex FeatureColor1 { get; set; } = 0;
        public ColorIndex FeatureColor2 { get; set; } = 0;
        public ColorIndex SpecularColor { get; set; } = 0;
        public VehicleExtra Extras(int id) => extras.TryGetValue(id, out var e) ? e : null;

        public Ped GetPedOnSeat(VehicleSeat seat)
        {
            if (seat == VehicleSeat.AnyPassenger) return seats.Where(s => s.Key >= 0).Select(s => s.Value).FirstOrDefault();
            return seats.TryGetValue(seat, out var p) ? p : null;
        }
        public Ped CreatePedOnSeat(VehicleSeat seat) => CreatePedOnSeat(seat, new Model("M_Y_MULTIPLAYER"));
        public Ped CreatePedOnSeat(VehicleSeat seat, Model m)
        {
            if (!m.IsPed) return null;
            var p = new Ped(m, pos);
            p.WarpIntoVehicle(this, seat);
            return p;
        }
        public Blip AttachBlip() => blip = new Blip(this);
        public void NoLongerNeeded() => required = false;
        public void Delete()
        {
            if (!Alive) return;
            foreach (var p in seats.Values.ToList()) p.Delete();
            Remove();
        }
        internal override void Remove()
        {
            Playback.Stop(this);
            base.Remove();
            Image.VehiclePool.Remove(handle);
            Sim.Vehicles.Remove(this);
        }

        public static bool operator ==(Vehicle a, Vehicle b) => ReferenceEquals(a, b);
        public static bool operator !=(Vehicle a, Vehicle b) => !ReferenceEquals(a, b);
        public override bool Equals(object o) => ReferenceEquals(this, o);
        public override int GetHashCode() => handle;
    }

    public class ColorIndex
    {
        public int Index;
        public static implicit operator ColorIndex(int i) => new ColorIndex { Index = i };
        public static implicit operator ColorIndex(float f) => new ColorIndex { Index = (int)f };
        public override string ToString() => Index.ToString();
    }

    public class VehicleExtra
    {
        internal VehicleExtra(int id) { ID = id; }
        public int ID { get; }
        public bool Enabled { get; set; }
    }

    public class Ped : @base.Object, @base.iHandleObject
    {
        internal Vehicle vehicle, attachedTo;
        internal VehicleSeat seat;
        internal Vector3 attachOffset;
        static int nextHandle = 0x10000;

        internal unsafe Ped(Model m, Vector3 position)
        {
            model = m; handle = nextHandle++;
            MakeBlock(Image.Alloc(0x2000), 0xDD, position);
            *(byte*)(address + 0x2E) = (byte)Image.ModelIndex((uint)m.Hash, 0);
            Skin = new PedSkin(this);
            Task = new PedTasks(this);
            Sim.Peds.Add(this);
        }
        internal static void ResetHandles() => nextHandle = 0x10000;

        public int Handle => handle;
        public Vehicle CurrentVehicle => vehicle;
        public bool isSittingInVehicle() => vehicle != null;
        public Vector3 Position { get => vehicle != null ? vehicle.pos : pos; set { Leave(); pos = value; } }
        public float Heading { get => vehicle != null ? vehicle.heading : heading; set => heading = value; }
        public Model Model => model;
        public PedSkin Skin { get; }
        public PedTasks Task { get; }
        public int Health { get; set; } = 200;
        /// <summary>
        /// Always false in this stub, unlike the real library, which asks the game whether the ped
        /// is in water.
        /// </summary>
        public bool isInWater => false;
        public bool isDead => Health <= 0;
        public bool isRequiredForMission { get => required; set => required = value; }
        public bool WillFlyThroughWindscreen { get; set; } = true;
        public bool Visible { get => visible; set => visible = value; }
        public bool FreezePosition { get => frozen; set => frozen = value; }

        public void WarpIntoVehicle(Vehicle v, VehicleSeat s)
        {
            if (v is null || !v.Alive) return;
            Leave();
            if (v.seats.TryGetValue(s, out var other)) other.Leave();
            attachedTo = null;
            vehicle = v; seat = s; v.seats[s] = this;
        }
        internal void Leave()
        {
            if (vehicle is null) return;
            pos = vehicle.pos + Helper.HeadingToDirection(vehicle.heading + 90) * 2;
            vehicle.seats.Remove(seat);
            vehicle = null;
        }
        public void Delete()
        {
            if (!Alive || this == Sim.Player.Character) return;
            Leave();
            Remove();
            Image.Free(address);
            Sim.Peds.Remove(this);
        }

        public static bool operator ==(Ped a, Ped b) => ReferenceEquals(a, b);
        public static bool operator !=(Ped a, Ped b) => !ReferenceEquals(a, b);
        public override bool Equals(object o) => ReferenceEquals(this, o);
        public override int GetHashCode() => handle;
    }

    public class PedSkin
    {
        readonly Ped ped;
        readonly Dictionary<PedComponent, PedComponentInfo> parts = new Dictionary<PedComponent, PedComponentInfo>();
        internal PedSkin(Ped p) { ped = p; }
        public Model Model => ped.model;
        public PedComponentInfo Component(PedComponent c)
        {
            if (!parts.TryGetValue(c, out var i)) parts[c] = i = new PedComponentInfo();
            return i;
        }
    }

    public class PedComponentInfo
    {
        public int ModelIndex { get; private set; }
        public int TextureIndex { get; private set; }
        public bool ChangeIfValid(int model, int texture)
        {
            // Any non-negative pair is accepted here; the real library first asks the game whether
            // the variation exists for the ped's model, so values this stub accepts may be refused
            // there.
            if (model < 0 || texture < 0) return false;
            ModelIndex = model; TextureIndex = texture;
            return true;
        }
    }

    public class PedTasks
    {
        readonly Ped ped;
        internal PedTasks(Ped p) { ped = p; }
        /// <summary>
        /// Does nothing in this stub; in the real library it clears every task the ped has.
        /// </summary>
        public void ClearAll() { }
        /// <summary>
        /// Warps the ped in at once, while the real task makes the ped walk to the vehicle and get
        /// in over several frames.
        /// </summary>
        public void EnterVehicle(Vehicle v, VehicleSeat s) => ped.WarpIntoVehicle(v, s);
    }

    public class Player
    {
        internal Player(Ped p) { Character = p; }
        public Ped Character { get; }
        /// <summary>
        /// Only stored in this stub, while the real property hands control of the character to or
        /// from the player.
        /// </summary>
        public bool CanControlCharacter { get; set; } = true;
    }

    public class Object : @base.Object, @base.iHandleObject
    {
        static int nextHandle = 0x20000;
        internal bool lights;

        internal Object(Model m, Vector3 position)
        {
            model = m; handle = nextHandle++;
            MakeBlock(Image.Alloc(0x2000), 0x1D, position);
            Sim.Objects.Add(this);
        }
        internal static void ResetHandles() => nextHandle = 0x20000;

        public int Handle => handle;
        public Vector3 Position { get => pos; set => pos = value; }
        public float Heading { get => heading; set => heading = value; }
        public Vector3 Rotation { get => new Vector3(rot.X, rot.Y, heading); set { rot = value; Heading = value.Z; } }
        public bool Collision { get => collision; set => collision = value; }
        public Model Model => model;
        public void Delete()
        {
            if (!Alive) return;
            Remove();
            Image.Free(address);
            Sim.Objects.Remove(this);
        }

        public static bool operator ==(Object a, Object b) => ReferenceEquals(a, b);
        public static bool operator !=(Object a, Object b) => !ReferenceEquals(a, b);
        public override bool Equals(object o) => ReferenceEquals(this, o);
        public override int GetHashCode() => handle;
    }

    public class Blip
    {
        internal bool Alive = true;
        internal @base.Object target;
        internal Blip(@base.Object t) { target = t; Sim.Blips.Add(this); }
        public BlipColor Color { get; set; }
        public BlipIcon Icon { get; set; }
        public void Delete() { Alive = false; Sim.Blips.Remove(this); }
    }

    public class Camera
    {
        internal bool Alive = true, active;
        internal @base.Object pointAt;
        internal Vector3? pointAtCoord;

        public Camera() { Sim.Cameras.Add(this); }
        public Vector3 Position { get; set; }
        public float Heading { get; set; }
        public Vector3 Direction
        {
            get => Helper.HeadingToDirection(Heading);
            set { if (value.X != 0 || value.Y != 0) Heading = Helper.DirectionToRotation(value).Z; }
        }
        public bool isActive => active && Alive;
        public void Activate() { foreach (var c in Sim.Cameras) c.active = false; active = true; }
        public void Deactivate() => active = false;
        public void Delete() { Alive = false; active = false; Sim.Cameras.Remove(this); }

        // Visible when in front of the camera within a 90 degree cone (or touching it).
        public bool isSphereVisible(Vector3 center, float radius)
        {
            var d = center - Position;
            var f = Direction;
            float along = d.X * f.X + d.Y * f.Y;
            float side = Math.Abs(d.X * f.Y - d.Y * f.X);
            // Works in the ground plane with a fixed 90 degree cone and ignores height, while the
            // real camera test uses the game's own view.
            return d.DistanceTo(new Vector3()) <= radius || (along > 0 && side <= along + radius);
        }

        // Screen pixels of a world point, or null when behind the camera.
        internal Vector2? Project(Vector3 p)
        {
            var d = p - Position;
            var f = Direction;
            float along = d.X * f.X + d.Y * f.Y;
            if (along <= 0.1f) return null;
            float side = d.X * f.Y - d.Y * f.X, up = d.Z - 0;
            return new Vector2(Game.Resolution.Width * (0.5f + side / along * 0.5f), Game.Resolution.Height * (0.5f - up / along * 0.5f));
        }
    }
}
