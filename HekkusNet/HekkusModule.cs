/*
 * Owns one native module handle, made at construction from the process instance handle. Each
 * member forwards that handle to the matching Module_ function. HekkusSound.PlayMod reads the
 * handle through HekkusObject.
 */
using System;

namespace HekkusNet
{
	public class HekkusModule : IDisposable
	{
		#region Properties
		/// <summary>
		/// Holds the result of Module_Create; it is IntPtr.Zero after Dispose, or if creation
		/// returned zero.
		/// </summary>
		private IntPtr unmanagedObject;
		public IntPtr HekkusObject { get { return unmanagedObject; } }
		#endregion
		#region Methods & Functions

		public HekkusModule()
		{
			IntPtr hInst = Hekkus.GetHInstance();
			unmanagedObject = Hekkus.Module_Create(hInst);
		}

		/// <summary>
		/// Clears the handle, so a second call destroys nothing.
		/// </summary>
		public void Dispose()
		{
			// A zero handle means creation failed or Dispose already ran, so Module_Destroy is
			// skipped.
			if (unmanagedObject != IntPtr.Zero)
				Hekkus.Module_Destroy(unmanagedObject);
			unmanagedObject = IntPtr.Zero;
		}

		public int Volume
		{
			get { return GetVolume(); }
			set { SetVolume(value); }
		}

		public void SetVolume(int volume)
		{
			// The unchecked cast turns a negative volume into a large uint, for example -1 becomes
			// 4294967295.
			Hekkus.Module_SetVolume(unmanagedObject, (uint)volume);
		}

		public int GetVolume()
		{
			return (int)Hekkus.Module_GetVolume(unmanagedObject);
		}

		public bool Loop
		{
			get { return GetLoop(); }
			set { SetLoop(value); }
		}

		public void SetLoop(bool Loop)
		{
			Hekkus.Module_SetLoop(unmanagedObject, Loop);
		}

		public bool GetLoop()
		{
			return Hekkus.Module_GetLoop(this.unmanagedObject);
		}

		public bool LoadFile(string fileName)
		{
			// Failure comes back as false and is not turned into an exception.
			return Hekkus.Module_LoadFile(this.unmanagedObject, fileName);
		}
		#endregion
	}
}
