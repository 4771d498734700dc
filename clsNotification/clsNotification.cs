using System;
using System.Runtime.InteropServices;

/// <summary>
// Requires Reference to  : System.Runtime.InteropServices
/// </summary>

public class clsNotification
{

	/// <summary>
	/// Sound Event Enum
	/// </summary>
	enum SoundEvent
	{
		All = 0,
		RingLine1 = 1, 
		RingLine2 = 2, 
		KnownCallerLine1 = 3,
		RoamingLine1 = 4, 
		RingVoip = 5,

	}
	/// <summary>
	/// Sound File Info structure
	/// </summary>
	public struct SNDFILEINFO 
	{
		/// <summary>
		/// ByValTStr with SizeConst 260 gives a fixed inline character buffer. Strings longer than
		/// this are cut off when marshalled.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)] 
		public string szPathNameNative;
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)] 
		public string szDisplayNameNative;
		/// <summary>
		/// SstType is marshalled as a 4-byte enum after the two fixed 260-character buffers, so the
		/// field order must match the native layout.
		/// </summary>
		public SoundType SstType;
	}	


	/// <summary>
	/// Sound type enum
	/// </summary>
	public enum SoundType
	{
		On = 0,
		File = 1 ,
		Vibrate = 2 ,
		None = 3,
		
	}

	// Set Ringer Sound
	[DllImport("aygshell.dll", SetLastError = true)]
	private static extern uint SndSetSound(SoundEvent seSoundEvent, ref SNDFILEINFO pSoundFileInfo, bool fSuppressUI);
	// Get Ringer Status
	[DllImport("aygshell.dll", SetLastError = true)]
	private static extern uint SndGetSound(SoundEvent seSoundEvent, ref SNDFILEINFO pSoundFileInfo);

/// <summary>
/// Change to Vibrate
/// </summary>
/// <returns></returns>
	public int SetRingerVibrate()
	{
		SNDFILEINFO s = new SNDFILEINFO();
		s.SstType = SoundType.Vibrate;
		// A nonzero return from SndSetSound is reported as 1, and zero as 0. Only the SstType
		// field is set here, so the path and display name are sent empty.
		uint result = SndSetSound(SoundEvent.All, ref s, true);
		if (result != 0) return 1;
		return 0;
	}
/// <summary>
/// Turn Ringer Off
/// </summary>
/// <returns></returns>
	public int SetRingerOff()
	{
		SNDFILEINFO s = new SNDFILEINFO();
		s.SstType = SoundType.None;
		uint result = SndSetSound(SoundEvent.All, ref s, true);
		if (result != 0) return 1;
		return 0;
	}
/// <summary>
/// Turn Ringer On
/// </summary>
/// <returns></returns>
	public int SetRingerOn()
	{
		SNDFILEINFO s = new SNDFILEINFO();
		s.SstType = SoundType.On;
		uint result = SndSetSound(SoundEvent.All, ref s, true);
		if (result != 0) return 1;
		return 0;
	}
	/// <summary>
	/// save Ringer
	/// </summary>
	/// <returns></returns>
	SNDFILEINFO mOldSoundFileInfo = new SNDFILEINFO();
	/// <summary>
	/// This must succeed before RestoreSound. Otherwise RestoreSound sends the all-default
	/// structure, which has SstType On (0).
	/// </summary>
	public int SaveSound()
	{
		uint result = SndGetSound(SoundEvent.All, ref mOldSoundFileInfo);
		if (result != 0) return 1;
		return 0;
	}
	/// <summary>
	/// restore Ringer
	/// </summary>
	/// <returns></returns>
	public int RestoreSound()
	{
		uint result = SndSetSound(SoundEvent.All, ref mOldSoundFileInfo, true);
		if (result != 0) return 1;
		return 0;
	}
	/// <summary>
	/// return Ringer
	/// </summary>
	/// <returns></returns>
	SNDFILEINFO mCurrentSoundFileInfo = new SNDFILEINFO();
	public SNDFILEINFO GetSound()
	{
		// The return value is ignored. On failure, the fields from the previous call are returned
		// unchanged.
		SndGetSound(SoundEvent.All, ref mCurrentSoundFileInfo);
		return mCurrentSoundFileInfo; 
	}


}
