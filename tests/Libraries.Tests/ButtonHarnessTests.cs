/*
 * Drives ButtonHarness with real key presses sent by the xdotool command-line tool and checks the
 * exact order of the press and release events it raises. Run starts the key script and blocks in
 * ActivateButtonHarness until the harness is disposed, then waits for the script to exit. One test
 * checks custom keys and the fixed directional, space and Return keys; the other checks that a
 * held key is not repeated.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using Xunit;

public class ButtonHarnessTests
{
    // Presses keys on the test display while ActivateButtonHarness polls them; the events come
    // back as "press button key" and "release button key". Button 5's release ends the run.
    static List<string> Run(ButtonHarness harness, string xdotool)
    {
        List<string> events = new List<string>();
        harness.B_Press += delegate(int button, int key) { events.Add("press " + button + " " + key); };
        harness.B_Release += delegate(int button, int key)
        {
            events.Add("release " + button + " " + key);
            if (button == 5) harness.Dispose();
        };
        // The script opens with a 0.3 s sleep so the harness is already polling when the first key
        // goes down, and the timer disposes the harness after 20 s so a lost button-5 release
        // cannot block the test forever.
        using (Process keys = Process.Start("xdotool", "sleep 0.3 " + xdotool))
        using (new Timer(delegate { harness.Dispose(); }, null, 20000, Timeout.Infinite))
        {
            harness.ActivateButtonHarness();
            keys.WaitForExit();
        }
        return events;
    }

    static string Tap(string key)
    {
        // Each tap holds the key 0.1 s, then waits 0.1 s; Tap("a") gives "keydown a sleep 0.1
        // keyup a sleep 0.1 ", and the trailing space lets taps be joined into one script.
        return "keydown " + key + " sleep 0.1 keyup " + key + " sleep 0.1 ";
    }

    [Fact]
    public void ReportsEveryButtonWithCustomKeysUntilDisposed()
    {
        ButtonHarness harness = new ButtonHarness(0x41, 0x42, 0x43, 0x44, 0x45);
        Assert.Equal("Jane Doe", harness.RegisteredTo());
        string script = "";
        foreach (string key in new[] { "a", "b", "c", "d", "Up", "Down", "Left", "Right", "space", "Return", "e" })
            script += Tap(key);

        List<string> events = Run(harness, script);

        List<string> expected = new List<string>();
        // The arrow keys come back as buttons 6-9 and both space and Return as button 10, with
        // codes of their own rather than the constructor's keys; e is tapped last because its
        // release ends the run.
        int[] buttons = { 1, 2, 3, 4, 6, 7, 8, 9, 10, 10, 5 };
        int[] codes = { 0x41, 0x42, 0x43, 0x44, 0x26, 0x28, 0x25, 0x27, 0x86, 0x0D, 0x45 };
        for (int i = 0; i < buttons.Length; i++)
        {
            expected.Add("press " + buttons[i] + " " + codes[i]);
            expected.Add("release " + buttons[i] + " " + codes[i]);
        }
        Assert.Equal(expected, events);
    }

    [Fact]
    public void AHeldButtonIsReportedOnceAndReleasedOnce()
    {
        // Key 3 is held for 0.6 s but must still yield exactly one press and one release.
        List<string> events = Run(new ButtonHarness(), "keydown 3 sleep 0.6 keyup 3 sleep 0.1 " + Tap("5"));
        Assert.Equal(new[] { "press 3 195", "release 3 195", "press 5 197", "release 5 197" }, events);
    }
}
