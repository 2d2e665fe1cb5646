/*
 * Owns one native sound-engine handle, made at construction. Open forwards to Sound_open, or to
 * Sound_openEx when channel caps are given. Close, Suspend and Resume pass the handle straight
 * through. The playback methods add the handle of a HekkusSoundFX or HekkusModule, read through
 * its HekkusObject property. Every int argument is cast to uint on the way in, and every uint
 * result is cast back to int.
 */
using System;

namespace HekkusNet
{
	public class HekkusSound : IDisposable
	{
		#region Properties
		private IntPtr unmanagedObject;
		public IntPtr HekkusObject { get { return unmanagedObject; } }
		#endregion 
		#region Methods & Functions
		public HekkusSound()
		{
			IntPtr hInst = Hekkus.GetHInstance();
			unmanagedObject = Hekkus.Sound_Create(hInst);
		}

		/// <summary>
		/// Calls only Sound_Destroy, not Sound_close. It zeroes the handle so a repeat call does
		/// nothing.
		/// </summary>
		public void Dispose()
		{
			if (unmanagedObject != IntPtr.Zero)
				Hekkus.Sound_Destroy(unmanagedObject);
			unmanagedObject = IntPtr.Zero;
		}

		public bool Open(int freqmix, bool stereo)
		{
			// The native bool result is returned as-is, so a failed open shows only as false.
			return Hekkus.Sound_open(unmanagedObject, (uint)freqmix, stereo);
		}

		public bool Open(int freqmix, int maxmodchannels, int maxsfxchannels, bool stereo)
		{
			return Hekkus.Sound_openEx(unmanagedObject, (uint)freqmix, (uint)maxmodchannels, (uint)maxsfxchannels, stereo);
		}

		public void Close()
		{
			// The bool result of Sound_close is discarded, so a failed close goes unreported.
			Hekkus.Sound_close(unmanagedObject);
		}

		public void Suspend()
		{
			Hekkus.Sound_suspend(unmanagedObject);
		}

		public void Resume()
		{
			Hekkus.Sound_resume(unmanagedObject);
		}

		public int GetMaxChannelMod()
		{
			// A uint above int.MaxValue wraps negative in the default unchecked cast, for example
			// 4294967295 becomes -1.
			return (int)Hekkus.Sound_maxChannelMod(unmanagedObject);
		}

		public int GetMaxChannelSfx()
		{
			return (int)Hekkus.Sound_maxChannelSFX(unmanagedObject);
		}

		public int GetPlayingChannelMod()
		{
			return (int)Hekkus.Sound_playingChannelMod(unmanagedObject);
		}

		public int GetPlayingChannelSfx()
		{
			return (int)Hekkus.Sound_playingChannelSFX(unmanagedObject);
		}

		public int PlaySfx(HekkusSoundFX sound)
		{
			// A null sound throws NullReferenceException before the native call. A disposed sound
			// passes IntPtr.Zero.
			return (int)Hekkus.Sound_playSFX(unmanagedObject, sound.HekkusObject);
		}

		public void StopSFX(int chl)
		{
			// Negative channel numbers wrap to large uints, for example -1 becomes 4294967295.
			Hekkus.Sound_stopSFX(unmanagedObject, (uint)chl);
		}

		public void PauseSFX()
		{
			Hekkus.Sound_pauseSFX(unmanagedObject);
		}

		public void ResumeSFX()
		{
			Hekkus.Sound_resumeSFX(unmanagedObject);
		}

		public int PlayMod(HekkusModule module)
		{
			// Like PlaySfx: a null module throws before the native call, and the uint result is
			// cast to int.
			return (int)Hekkus.Sound_playMod(unmanagedObject, module.HekkusObject);
		}

		public void StopMod()
		{
			Hekkus.Sound_stopMod(unmanagedObject);
		}

		public void PauseMod()
		{
			Hekkus.Sound_pauseMod(unmanagedObject);
		}

		public void ResumeMod()
		{
			Hekkus.Sound_resumeMod(unmanagedObject);
		}

		public int VolumeSFX
		{
			get { return GetVolumeSFX(); }
			set { SetVolumeSFX(value); }
		}

		public void SetVolumeSFX(int volume)
		{
			// Same unchecked int-to-uint cast as the module volume, so -1 reaches the native side
			// as 4294967295.
			Hekkus.Sound_SetVolumeSFX(unmanagedObject, (uint)volume);
		}

		public int GetVolumeSFX()
		{
			return (int)Hekkus.Sound_GetVolumeSFX(unmanagedObject);
		}

		public int VolumeMod
		{
			get { return GetVolumeMod(); }
			set { SetVolumeMod(value); }
		}

		public void SetVolumeMod(int volume)
		{
			// Sets the engine-wide module volume, separate from each HekkusModule's own Volume.
			Hekkus.Sound_SetVolumeMod(unmanagedObject, (uint)volume);
		}

		public int GetVolumeMod()
		{
			return (int)Hekkus.Sound_GetVolumeMod(unmanagedObject);
		}

		#endregion
	}
}
