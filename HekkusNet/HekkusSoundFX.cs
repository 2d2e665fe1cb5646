/*
 * Owns one native sound-effect handle, made at construction from the process instance handle. The
 * Volume and Loop properties forward to their get and set pairs. LoadFile reports native success
 * as a bool. HekkusSound.PlaySfx reads HekkusObject to play the effect.
 */
using System;

namespace HekkusNet
{
	/// <summary>
	/// Owns one native effect handle; same Dispose rules as HekkusModule, with no finalizer.
	/// </summary>
	public class HekkusSoundFX : IDisposable
	{
		#region Properties
		private IntPtr unmanagedObject;
		public IntPtr HekkusObject { get { return unmanagedObject; } }
		#endregion
		#region Methods & Functions
		public HekkusSoundFX()
		{
			IntPtr hInst = Hekkus.GetHInstance();
			// The handle is stored unchecked; if it is zero, Dispose skips SoundFX_Destroy.
			unmanagedObject = Hekkus.SoundFX_Create(hInst);
		}

		public void Dispose()
		{
			if (unmanagedObject != IntPtr.Zero)
				Hekkus.SoundFX_Destroy(unmanagedObject);
			unmanagedObject = IntPtr.Zero;
		}

		public int Volume
		{
			get { return GetVolume(); }
			set { SetVolume(value); }
		}

		public void SetVolume(int volume)
		{
			// The unchecked cast turns -1 into 4294967295 before it reaches SoundFX_SetVolume.
			Hekkus.SoundFX_SetVolume(unmanagedObject, (uint)volume);
		}

		public int GetVolume()
		{
			return (int)Hekkus.SoundFX_GetVolume(unmanagedObject);
		}

		public bool Loop
		{
			get { return GetLoop(); }
			set { SetLoop(value); }
		}

		public void SetLoop(bool Loop)
		{
			Hekkus.SoundFX_SetLoop(unmanagedObject, Loop);
		}

		public bool GetLoop()
		{
			return Hekkus.SoundFX_GetLoop(this.unmanagedObject);
		}

		public bool LoadFile(string fileName)
		{
			// Returns false on native failure, and the handle stays valid for another LoadFile
			// attempt.
			return Hekkus.SoundFX_LoadFile(this.unmanagedObject, fileName);
		}
		#endregion
	}
}
