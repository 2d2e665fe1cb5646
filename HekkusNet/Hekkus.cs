/*
 * Declares the entry points into HekkusSS.dll for three kinds of native object: a sound engine,
 * modules and sound effects. Each kind is made by its Create function from an instance handle, and
 * every later call takes the IntPtr that Create returned as its first argument. The wrapper
 * classes keep that handle and call these statics with it. Sound_playSFX and Sound_playMod also
 * take the handle of an effect or a module. GetHInstance supplies the hInst passed to each Create
 * call.
 */
using System;
using System.Runtime.InteropServices;

namespace HekkusNet
{
	public class Hekkus
	{
		#region HekkusSound Native functions
		/// <summary>
		/// The returned pointer is the engine handle that every other Sound_ function takes as
		/// pSound.
		/// </summary>
		[DllImport("HekkusSS.dll")] public static extern IntPtr Sound_Create(IntPtr hInst);
		/// <summary>
		/// Returns a uint, which the wrappers' Dispose methods discard.
		/// </summary>
		[DllImport("HekkusSS.dll")] public static extern uint  Sound_Destroy(IntPtr pSound);

		/// <summary>
		/// By default the bool parameters and results marshal as 4-byte Win32 BOOL values.
		/// </summary>
		[DllImport("HekkusSS.dll")] public static extern bool Sound_open(IntPtr pSound, uint freqmix, bool stereo);
		/// <summary>
		/// Same as Sound_open, with caps on module and effect channels as extra arguments.
		/// </summary>
		[DllImport("HekkusSS.dll")] public static extern bool Sound_openEx(IntPtr pSound, uint freqmix, uint maxmodchannels, uint maxsfxchannels, bool stereo);
		[DllImport("HekkusSS.dll")] public static extern bool Sound_close(IntPtr pSound);

		[DllImport("HekkusSS.dll")] public static extern void Sound_suspend(IntPtr pSound);
		[DllImport("HekkusSS.dll")] public static extern void Sound_resume(IntPtr pSound);

		[DllImport("HekkusSS.dll")] public static extern uint Sound_maxChannelMod(IntPtr pSound);
		[DllImport("HekkusSS.dll")] public static extern uint Sound_maxChannelSFX(IntPtr pSound);
		[DllImport("HekkusSS.dll")] public static extern uint Sound_playingChannelMod(IntPtr pSound);
		[DllImport("HekkusSS.dll")] public static extern uint Sound_playingChannelSFX(IntPtr pSound);
		
		/// <summary>
		/// Takes the engine handle and the effect handle from SoundFX_Create; the uint result goes
		/// back to the caller unchanged apart from the wrapper's cast.
		/// </summary>
		[DllImport("HekkusSS.dll")] public static extern uint Sound_playSFX(IntPtr pSound, IntPtr sndfx);
		[DllImport("HekkusSS.dll")] public static extern void Sound_stopSFX(IntPtr pSound, uint chl);		
		[DllImport("HekkusSS.dll")] public static extern void Sound_pauseSFX(IntPtr pSound);
		[DllImport("HekkusSS.dll")] public static extern void Sound_resumeSFX(IntPtr pSound);
		
		/// <summary>
		/// Takes the module handle from Module_Create, in the same way Sound_playSFX takes an
		/// effect handle.
		/// </summary>
		[DllImport("HekkusSS.dll")] public static extern uint Sound_playMod(IntPtr pSound, IntPtr mod);
		[DllImport("HekkusSS.dll")] public static extern void Sound_stopMod(IntPtr pSound);
		[DllImport("HekkusSS.dll")] public static extern void Sound_pauseMod(IntPtr pSound);
		[DllImport("HekkusSS.dll")] public static extern void Sound_resumeMod(IntPtr pSound);

		[DllImport("HekkusSS.dll")] public static extern void Sound_SetVolumeSFX(IntPtr pSound, uint v);
		[DllImport("HekkusSS.dll")] public static extern uint Sound_GetVolumeSFX(IntPtr pSound);

		[DllImport("HekkusSS.dll")] public static extern void Sound_SetVolumeMod(IntPtr pSound, uint v);
		[DllImport("HekkusSS.dll")] public static extern uint Sound_GetVolumeMod(IntPtr pSound);


		#endregion
		#region HekkusModule Native functions
		/// <summary>
		/// Returns the handle that the other Module_ functions take as pModule.
		/// </summary>
		[DllImport("HekkusSS.dll")] public static extern IntPtr Module_Create(IntPtr hInst);
		[DllImport("HekkusSS.dll")] public static extern uint Module_Destroy(IntPtr pModule);
		[DllImport("HekkusSS.dll")] public static extern void Module_SetVolume(IntPtr pModule, uint v);
		[DllImport("HekkusSS.dll")] public static extern uint Module_GetVolume(IntPtr pModule);
		[DllImport("HekkusSS.dll")] public static extern void Module_SetLoop(IntPtr pModule, bool l);
		[DllImport("HekkusSS.dll")] public static extern bool Module_GetLoop(IntPtr pModule);
		/// <summary>
		/// The file name is marshalled with the DllImport default character set, because no CharSet
		/// is given.
		/// </summary>
		[DllImport("HekkusSS.dll")] public static extern bool Module_LoadFile(IntPtr pModule, string modname);

		#endregion
		#region HekkusSoundFX Native functions
		/// <summary>
		/// Returns the handle that the other SoundFX_ functions take as pSoundFX.
		/// </summary>
		[DllImport("HekkusSS.dll")] public static extern IntPtr SoundFX_Create(IntPtr hInst);
		[DllImport("HekkusSS.dll")] public static extern uint SoundFX_Destroy(IntPtr pSoundFX);
		[DllImport("HekkusSS.dll")] public static extern void SoundFX_SetVolume(IntPtr pSoundFX, uint v);
		[DllImport("HekkusSS.dll")] public static extern uint SoundFX_GetVolume(IntPtr pSoundFX);
		[DllImport("HekkusSS.dll")] public static extern void SoundFX_SetLoop(IntPtr pSoundFX, bool l);
		[DllImport("HekkusSS.dll")] public static extern bool SoundFX_GetLoop(IntPtr pSoundFX);
		[DllImport("HekkusSS.dll")] public static extern bool SoundFX_LoadFile(IntPtr pSoundFX, string soundFxName);

		#endregion

		#region Accessory Methods 
		/// <summary>
		/// Bound to coredll.dll, so this lookup resolves only where that library exists.
		/// </summary>
		[DllImport("coredll.dll")]
		internal static extern IntPtr GetModuleHandle(string lpModuleName);

		public static IntPtr GetHInstance()
		{
			// A null module name asks for the handle of the executable that started the current
			// process, not of any DLL.
			return GetModuleHandle(null);
		}
		#endregion
	}
}
