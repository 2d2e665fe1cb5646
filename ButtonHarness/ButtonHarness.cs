using System; 
using System.Runtime.InteropServices;
using Microsoft.WindowsCE.Forms;
using System.Threading;

public delegate void ButtonPressEventHandler(int iEnumCode, int iKeyValue);
public delegate void ButtonReleaseEventHandler(int iEnumCode, int iKeyValue);
/*=============================================================
*
*   Description: This is a class for checking the input buttons
*                on the handheld device
*   
*
*==============================================================
*   Data Structures and Types
*==============================================================
*/
public partial class ButtonHarness
{
    #region Private DataStructures

    #endregion

    #region Private Constants

    /// <summary>
    /// Each m_keyStates entry uses bit 0 for "down now" and bit 1 for "down at the last poll". So
    /// 0x01 is just pressed, 0x03 is held, 0x02 is just released and 0x00 is up.
    /// </summary>
    protected const byte kCurrentMask = 0x01; // 00000001
    protected const byte kPreviousMask = 0x02; // 00000010

    /// <summary>
    /// Clears both the current and previous bits. With kNotPreviousMask, this lets a key's two
    /// state bits be reset without touching the upper six bits.
    /// </summary>
    protected const byte kClearMask = 0xFC; // 11111100
    protected const byte kNotPreviousMask = 0xFD; // 11111101 // everything but previous

    /// <summary>
    /// Shifting by one moves the current bit onto the previous bit: 0x01 &lt;&lt; 1 = 0x02.
    /// </summary>
    protected const Int32 kCurToPrevLeftShift = 1;
    protected const Int32 kNumKeys = 256;

    protected const uint MOD_ALT = 0x0001;
    protected const uint MOD_CONTROL = 0x0002;
    protected const uint MOD_SHIFT = 0x0004;
    protected const uint MOD_WIN = 0x0008;
    protected const uint MOD_KEYUP = 0x1000;

    /// <summary>
    /// Eleven codes at indices 0 to 10. The order must match the labels set in
    /// ActivateButtonHarness and the loop bound in RegisterHotKeys.
    /// </summary>
    private int[] HardwareKeys = new int[11] { 0x00C1, 0x00C2, 0x00C3, 0x00C4, 0x00C5, 0x26, 0x28, 0x25, 0x27, 0x86, 0x0D };

   
    #endregion

    #region Private Variables

    /// <summary>
    /// the key-state array
    /// </summary>
    protected byte[] m_keyStates = new byte[kNumKeys]; // 1 - the current key is down
                                                       // 0 - the current key is up
                                                       // Previous key
    /// <summary>
    /// The Message Window for the Buttons
    /// </summary>
    protected InputMessageWindow m_msgWindow = null;
    /// <summary>
    /// variable that goes to true when the device is running
    /// </summary>
    protected bool bRunning = false;
    /// <summary>
    /// Struct for the Key information - used only in ActivateButtonHarness
    /// </summary>
    private struct KeyData
    {
        public byte m_keyVal;
        public bool m_displayed;
        public string m_info;
        public bool m_release;
    }

    /// <summary>
    /// Class for the input message window
    /// </summary>
	protected class InputMessageWindow : MessageWindow
    {
        // 
        // Fields and types
        //

        protected const int WM_HOTKEY = 0x0312;

        //
        // Methods
        //

        protected override void WndProc(ref Message msg)
        {
            // WM_HOTKEY is consumed here and not passed to the base handler, so claimed buttons
            // get no default handling. Every other message is forwarded.
            if (msg.Msg == WM_HOTKEY)
            {
                // nothing happens here
            }
            else
                base.WndProc(ref msg);
        }

        public InputMessageWindow()
        {
        }

    }
    #endregion

    #region DLL Methods

    [DllImport("coredll.dll")]
    protected static extern UInt32 RegisterHotKey(IntPtr hWnd, Int32 id, UInt32 fsModifiers, UInt32 vk);

    [DllImport("coredll.dll")]
    protected static extern UInt32 UnregisterFunc1(UInt32 fsModifiers, Int32 id);

    [DllImport("coredll.dll")]
    protected static extern Int16 GetAsyncKeyState(Int32 vKey);
   
    #endregion

    #region Events
    private ButtonPressEventHandler m_b_press;


    public event ButtonPressEventHandler B_Press
    {
        // Synchronized locks on this instance, so subscribing and unsubscribing from different
        // threads cannot lose a handler.
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        add
        {
            m_b_press += value;
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        remove
        {
            m_b_press -= value;
        }
    }


    private ButtonReleaseEventHandler m_b_release;

    public event ButtonReleaseEventHandler B_Release
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        add
        {
            m_b_release += value;
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        remove
        {
            m_b_release -= value;
        }
    }

    // Event Invokers
    private void OnB_Press(Int32 i, Int32 v)
    {
        // The delegate stays null until something subscribes, so raising with no subscribers does
        // nothing. It is read once, as another thread may remove the last handler meanwhile.
        ButtonPressEventHandler press = m_b_press;
        if (press != null)
        {
            // Handlers run synchronously on the thread running ActivateButtonHarness, so a slow
            // handler delays the next poll.
            press(i, v);
        }
    }
    private void OnB_Release(Int32 i, Int32 v)
    {
        ButtonReleaseEventHandler release = m_b_release;
        if (release != null)
        {
            release(i, v);
        }
    }


    #endregion

}
/*==============================================================
*   Methods
*==============================================================
*/
// Button Harness Partial
partial class ButtonHarness
{
    //-------------------------------------------------------------
    //
    // Constructors for ButtonHarness
    //
    public ButtonHarness()
    {
        m_msgWindow = new InputMessageWindow();
        bRunning = true;
        RegisterHotKeys();
    }
    /// <summary>
    /// Replaces only the first five codes, the ones labelled "key 1" to "key 5". The arrow and
    /// enter/return entries keep their defaults.
    /// </summary>
    public ButtonHarness(Int32 hKey1, Int32 hKey2, Int32 hKey3, Int32 hKey4, Int32 hKey5)
    {
        HardwareKeys[0] = hKey1;
        HardwareKeys[1] = hKey2;
        HardwareKeys[2] = hKey3;
        HardwareKeys[3] = hKey4;
        HardwareKeys[4] = hKey5;
        m_msgWindow = new InputMessageWindow();
        bRunning = true;
        RegisterHotKeys();
    }
    public void New()
    {
    }
    //
    //-------------------------------------------------------------
    /// <summary>
    /// Registers the hotkeys through Pocket PC for the ButtonHarness
    /// </summary>
    private void RegisterHotKeys()
    {
        // The bound of 10 covers all eleven entries of HardwareKeys.
        for (Int32 i = 0; i <= 10; i++)
        {
            // Any existing MOD_WIN registration for this id is released first, so the following
            // RegisterHotKey can claim the key for this message window.
            UnregisterFunc1(MOD_WIN, (byte)(HardwareKeys[i]));
            // The id is the key code cut to a byte, so each id stays within 0 to 255.
            RegisterHotKey(m_msgWindow.Hwnd, (byte)(HardwareKeys[i]), MOD_WIN, (UInt32)(HardwareKeys[i]));
        }
        // Resetting every state to zero means no key reads as just pressed or just released before
        // the first update.
        for (int i = 0; i < kNumKeys; i++)
        {
            m_keyStates[i] = 0; // all keystates are false
        }
    }
    //-------------------------------------------------------------
    /// <summary>
    /// Goes to launch the Button Harness
    /// </summary>
    public void ActivateButtonHarness()
    {
        KeyData[] m_keys = new KeyData[11];
 
        // The byte cast keeps every m_keyVal within 0 to 255, so it always indexes inside the
        // 256-entry m_keyStates.
        m_keys[0].m_keyVal = (byte)HardwareKeys[0];
        m_keys[0].m_displayed = false;
        m_keys[0].m_info = "key 1";
        m_keys[0].m_release = true;
        m_keys[1].m_keyVal = (byte)HardwareKeys[1];
        m_keys[1].m_displayed = false;
        m_keys[1].m_info = "key 2";
        m_keys[1].m_release = false;
        m_keys[2].m_keyVal = (byte)HardwareKeys[2];
        m_keys[2].m_displayed = false;
        m_keys[2].m_info ="key 3";
        m_keys[2].m_release = false;
        m_keys[3].m_keyVal = (byte)HardwareKeys[3];
        m_keys[3].m_displayed = false;
        m_keys[3].m_info = "key 4"; 
        m_keys[3].m_release =false;
        m_keys[4].m_keyVal = (byte)HardwareKeys[4];
        m_keys[4].m_displayed = false;
        m_keys[4].m_info = "key 5";
        m_keys[4].m_release = false;
        m_keys[5].m_keyVal = (byte)HardwareKeys[5];
        m_keys[5].m_displayed = false;
        m_keys[5].m_info = "key up";
        m_keys[5].m_release = false;
        m_keys[6].m_keyVal = (byte)HardwareKeys[6];
        m_keys[6].m_displayed = false;
        m_keys[6].m_info = "key down";
        m_keys[6].m_release = false;
        m_keys[7].m_keyVal = (byte)HardwareKeys[7];
        m_keys[7].m_displayed = false;
        m_keys[7].m_info = "key left";
        m_keys[7].m_release = false;
        m_keys[8].m_keyVal = (byte)HardwareKeys[8];
        m_keys[8].m_displayed = false;
        m_keys[8].m_info = "key right";
        m_keys[8].m_release = false;
        m_keys[9].m_keyVal = (byte)HardwareKeys[9];
        m_keys[9].m_displayed = false;
        m_keys[9].m_info = "key enter";
        m_keys[9].m_release = false;
        m_keys[10].m_keyVal = (byte)HardwareKeys[10];
        m_keys[10].m_displayed = false;
        m_keys[10].m_info = "key return";
        m_keys[10].m_release = false;
        
        ButtonHarness m_buttonHarness = null;
       
        // start the program
        m_buttonHarness = new ButtonHarness();
        // This loop stops only when bRunning on this instance turns false, for example through
        // Dispose called from an event handler. DoEvents below gives such code a chance to run.
        while (bRunning)
        {
            // look for key press and key up
            if (m_buttonHarness.KeyJustPressed(m_keys[0].m_keyVal))
                OnB_Press(1, m_keys[0].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[0].m_keyVal))
                    OnB_Release(1, m_keys[0].m_keyVal);
           
            if (m_buttonHarness.KeyJustPressed(m_keys[1].m_keyVal))
                OnB_Press(2, m_keys[1].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[1].m_keyVal))
                    OnB_Release(2, m_keys[1].m_keyVal);
            if (m_buttonHarness.KeyJustPressed(m_keys[2].m_keyVal))
                OnB_Press(3, m_keys[2].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[2].m_keyVal))
                    OnB_Release(3, m_keys[2].m_keyVal);
            if (m_buttonHarness.KeyJustPressed(m_keys[3].m_keyVal))
                OnB_Press(4, m_keys[3].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[3].m_keyVal))
                    OnB_Release(4, m_keys[3].m_keyVal);
            if (m_buttonHarness.KeyJustPressed(m_keys[4].m_keyVal))
                OnB_Press(5, m_keys[4].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[4].m_keyVal))
                    OnB_Release(5, m_keys[4].m_keyVal);
            if (m_buttonHarness.KeyJustPressed(m_keys[5].m_keyVal))
                OnB_Press(6, m_keys[5].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[5].m_keyVal))
                    OnB_Release(6, m_keys[5].m_keyVal);
            if (m_buttonHarness.KeyJustPressed(m_keys[6].m_keyVal))
                OnB_Press(7, m_keys[6].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[6].m_keyVal))
                    OnB_Release(7, m_keys[6].m_keyVal);
            if (m_buttonHarness.KeyJustPressed(m_keys[7].m_keyVal))
                OnB_Press(8, m_keys[7].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[7].m_keyVal))
                    OnB_Release(8, m_keys[7].m_keyVal);
            if (m_buttonHarness.KeyJustPressed(m_keys[8].m_keyVal))
                OnB_Press(9, m_keys[8].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[8].m_keyVal))
                    OnB_Release(9, m_keys[8].m_keyVal);
            if (m_buttonHarness.KeyJustPressed(m_keys[9].m_keyVal))
                OnB_Press(10, m_keys[9].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[9].m_keyVal))
                    OnB_Release(10, m_keys[9].m_keyVal);
            if (m_buttonHarness.KeyJustPressed(m_keys[10].m_keyVal))
                OnB_Press(10, m_keys[10].m_keyVal);
            else
                if (m_buttonHarness.KeyJustReleased(m_keys[10].m_keyVal))
                    OnB_Release(10, m_keys[10].m_keyVal);
           
            // since we only check the keystates, we must update the keystates
            m_buttonHarness.Update();

            // Sleep(0) gives up the rest of the time slice only to threads that are ready. The
            // loop still polls with no fixed delay.
            System.Threading.Thread.Sleep(0);

            // give up control on a Thread.Sleep() so UI can refresh
            System.Windows.Forms.Application.DoEvents();
        }

        // The polled instance is disposed only after the loop has ended.
        m_buttonHarness.Dispose();

    }

    //-------------------------------------------------------------
    /// <summary>
    /// Moves each key's current bit onto its previous bit and reads the key's current state
    /// </summary>
    private void Update()
    {
        for (Int32 i = 0; i < kNumKeys; i++)
        {
            byte current = (byte)((m_keyStates[i] & kCurrentMask) << kCurToPrevLeftShift);
            m_keyStates[i] = (byte)((m_keyStates[i] & kClearMask) | current);
            // the high bit of GetAsyncKeyState is set while the key is down
            if ((GetAsyncKeyState(i) & 0x8000) != 0)
                m_keyStates[i] |= kCurrentMask;
        }
    }
    //-------------------------------------------------------------
    //
    // Query Methods
    // use these to get information about key states. Primarily
    // for your error checking.
    //
    // return true iif the key has just been pressed
    // that is, this key has just been pressed this frame
    /// <summary>
    /// the key is just pressed
    /// </summary>
    /// <param name="vKey"></param>
    /// <returns></returns>
    private bool KeyJustPressed(Byte vKey)
    {
        // True only for the bit pattern 0x01. A held key (0x03) gives false, so a press is
        // reported once rather than on every pass.
        if ((m_keyStates[vKey] & kCurrentMask) != 0 &&
               (m_keyStates[vKey] & kPreviousMask) == 0)
        {
            return true;
        }
        return false;
    }

    // return true iif this key has just been released
    // that is, this key has just been released this frame
    /// <summary>
    /// the key was just released
    /// </summary>
    /// <param name="vKey"></param>
    /// <returns></returns>
    private bool KeyJustReleased(Byte vKey)
    {
        // True only for the bit pattern 0x02: down at the last poll, up now.
        if ((m_keyStates[vKey] & kCurrentMask) == 0 &&
               (m_keyStates[vKey] & kPreviousMask) != 0)
        {
            return true;
        }
        return false;
    }

    // return true iif this key is currently down
    // that is, this key is being held
    /// <summary>
    /// the key is currently being pressed
    /// </summary>
    /// <param name="vKey"></param>
    /// <returns></returns>
    private bool KeyPressed(Byte vKey)
    {
        // The previous bit is ignored, so this is true both on the first pass and while the key is
        // held.
        if ((m_keyStates[vKey] & kCurrentMask) != 0)
        {
            return true;
        }
        return false;
    }

    // return true iif this key is currently up
    // that is, this key is not being held
    /// <summary>
    /// the key is currently not being pressed
    /// </summary>
    /// <param name="vKey"></param>
    /// <returns></returns>
    private bool KeyReleased(Byte vKey)
    {
        if ((m_keyStates[vKey] & kCurrentMask) == 0)
        {
            return true;
        }
        return false;
    }
    /// <summary>
    /// the registered person to this code
    /// </summary>
    /// <returns>string</returns>
    public string RegisteredTo()
    {
        return "Jane Doe";
    }
    //-------------------------------------------------------------
    /// <summary>
    /// Disposes of this object
    /// </summary>
    public void Dispose()
    {
        // bRunning is cleared before the window is disposed, so a loop on this instance stops at
        // its next check. Disposing the window removes the window the hotkeys were registered to.
        bRunning = false;
        m_msgWindow.Dispose();
    }
    //-------------------------------------------------------------

}
