/*
 * Holds one recorded vehicle sample: a time, 16-bit velocity components, signed-byte right and top
 * vectors and control inputs, and float position.
 */
using System;

namespace MemBiter
{
	public struct VehicleRecordingEx
	{
		public int time;//4
		public UInt16 velx;//2
		public UInt16 vely;//2
		public UInt16 velz;
		public SByte rightx;
		public SByte righty;
		public SByte rightz;
		public SByte topx;
		public SByte topy;
		public SByte topz;
		public SByte steer;
		public SByte gaspedal;
		public SByte brake;
		public SByte handbreak;
		public float posx;
		public float posy;
		public float posz;
	}
    
}
