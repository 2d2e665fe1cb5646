// Prints the handheld's button events, with buttons 1-5 read from the keys A-E; releasing button 5
// (E) disposes the harness, which ends ActivateButtonHarness and the program.
using System;

class Program
{
    static ButtonHarness harness;

    static void Main()
    {
        harness = new ButtonHarness(0x41, 0x42, 0x43, 0x44, 0x45);
        Console.WriteLine("registered to " + harness.RegisteredTo());
        harness.B_Press += delegate(int button, int key) { Console.WriteLine("press " + button + " key " + key); };
        harness.B_Release += delegate(int button, int key)
        {
            Console.WriteLine("release " + button + " key " + key);
            if (button == 5) harness.Dispose();
        };
        harness.ActivateButtonHarness();
        Console.WriteLine("done");
    }
}
