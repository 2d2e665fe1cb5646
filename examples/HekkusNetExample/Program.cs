// Plays a module and an effect through HekkusNet: HekkusNetExample <module.mod> <effect.wav>
using System;
using HekkusNet;

class Program
{
    static int Main(string[] args)
    {
        // Exactly two paths are required; any other count prints the usage line and exits with
        // code 2 before any engine object is created.
        if (args.Length != 2)
        {
            Console.WriteLine("usage: HekkusNetExample <module.mod> <effect.wav>");
            return 2;
        }
        HekkusSound sound = new HekkusSound();
        HekkusModule module = new HekkusModule();
        HekkusSoundFX effect = new HekkusSoundFX();

        // Open's result is only printed, so the program carries on even if the engine does not
        // open.
        Console.WriteLine("open: " + sound.Open(22050, 8, 4, true));
        // A file that does not load is reported but is not fatal; its Play call below is then
        // skipped.
        bool moduleLoaded = module.LoadFile(args[0]);
        bool effectLoaded = effect.LoadFile(args[1]);
        if (!moduleLoaded) Console.WriteLine("module not loaded: " + args[0]);
        if (!effectLoaded) Console.WriteLine("effect not loaded: " + args[1]);

        sound.VolumeMod = 48;
        sound.VolumeSFX = 40;
        module.Volume = 64;
        module.Loop = true;
        effect.Volume = 32;
        effect.Loop = false;

        // -1 means no effect channel was taken, so StopSFX below runs only when PlaySfx returned a
        // channel.
        int channel = -1;
        if (moduleLoaded) Console.WriteLine("module started on " + sound.PlayMod(module) + " channels");
        if (effectLoaded)
        {
            channel = sound.PlaySfx(effect);
            Console.WriteLine("effect started on channel " + channel);
        }
        Console.WriteLine("channels: module {0} of {1}, effects {2} of {3}", sound.GetPlayingChannelMod(),
            sound.GetMaxChannelMod(), sound.GetPlayingChannelSfx(), sound.GetMaxChannelSfx());
        Console.WriteLine("volumes: engine module {0}, engine effects {1}, module {2} (loop {3}), effect {4} (loop {5})",
            sound.VolumeMod, sound.VolumeSFX, module.Volume, module.Loop, effect.Volume, effect.Loop);

        // As the engine tests expect, pausing drops both playing counts to zero and resuming
        // restores them.
        sound.PauseMod();
        sound.PauseSFX();
        Console.WriteLine("paused: module channels {0}, effect channels {1}", sound.GetPlayingChannelMod(), sound.GetPlayingChannelSfx());
        sound.ResumeMod();
        sound.ResumeSFX();
        Console.WriteLine("resumed: module channels {0}, effect channels {1}", sound.GetPlayingChannelMod(), sound.GetPlayingChannelSfx());

        if (channel >= 0) sound.StopSFX(channel);
        sound.StopMod();
        Console.WriteLine("stopped: module channels {0}, effect channels {1}", sound.GetPlayingChannelMod(), sound.GetPlayingChannelSfx());

        // The engine is closed first; the effect and the module are disposed before the engine
        // object itself.
        sound.Close();
        effect.Dispose();
        module.Dispose();
        sound.Dispose();
        return 0;
    }
}
