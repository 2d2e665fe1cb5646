/*
 * Exercises the HekkusNet engine end to end: opening with set channel limits, loading a module and
 * effects, setting volumes and loop flags, playing, pausing, resuming and stopping, then closing
 * and disposing. Playing-channel counts are the main thing checked after each step. The second
 * test covers how long an effect plays, files that do not load, and playing after Close.
 */
using System;
using System.Threading;
using HekkusNet;
using Xunit;

public class HekkusNetTests
{
    [Fact]
    public void PlaysAModuleAndAnEffectThroughTheEngine()
    {
        HekkusSound sound = new HekkusSound();
        HekkusModule module = new HekkusModule();
        HekkusSoundFX effect = new HekkusSoundFX();
        // The second and third arguments set the module and effect channel limits, which are read
        // back as 2 and 4 below.
        Assert.True(sound.Open(22050, 2, 4, false));
        Assert.Equal(2, sound.GetMaxChannelMod());
        Assert.Equal(4, sound.GetMaxChannelSfx());
        Assert.True(module.LoadFile("L1.mod"));
        Assert.True(effect.LoadFile("Fireball.wav"));

        sound.VolumeMod = 40;
        sound.VolumeSFX = 30;
        module.Volume = 20;
        module.Loop = true;
        effect.Volume = 10;
        effect.Loop = true;
        Assert.Equal(new[] { 40, 30, 20, 10 }, new[] { sound.VolumeMod, sound.VolumeSFX, module.Volume, effect.Volume });
        Assert.True(module.Loop && effect.Loop);

        // PlaySfx hands out effect channels from 0, so the first effect gets channel 0.
        sound.PlayMod(module);
        int channel = sound.PlaySfx(effect);
        Assert.Equal(0, channel);
        Assert.Equal(2, sound.GetPlayingChannelMod());   // the 4-channel module capped by the engine
        Assert.Equal(1, sound.GetPlayingChannelSfx());

        sound.PauseMod();
        sound.PauseSFX();
        Assert.Equal(0, sound.GetPlayingChannelMod() + sound.GetPlayingChannelSfx());
        sound.ResumeMod();
        sound.ResumeSFX();
        // Resuming restores the counts from before the pause: 2 module channels plus 1 effect
        // channel gives 3.
        Assert.Equal(3, sound.GetPlayingChannelMod() + sound.GetPlayingChannelSfx());

        sound.StopSFX(channel);
        sound.StopMod();
        Assert.Equal(0, sound.GetPlayingChannelMod() + sound.GetPlayingChannelSfx());
        sound.Close();
        effect.Dispose();
        module.Dispose();
        sound.Dispose();
        // Dispose sets each object's HekkusObject handle to IntPtr.Zero.
        Assert.Equal(new[] { IntPtr.Zero, IntPtr.Zero, IntPtr.Zero }, new[] { effect.HekkusObject, module.HekkusObject, sound.HekkusObject });
        effect.Dispose();                                   // a second Dispose destroys nothing
        module.Dispose();
        sound.Dispose();
    }

    [Fact]
    public void AnEffectEndsAfterItsLengthAndAFileThatDoesNotLoadDoesNotPlay()
    {
        HekkusSound sound = new HekkusSound();
        HekkusSoundFX effect = new HekkusSoundFX();
        HekkusSoundFX missing = new HekkusSoundFX();
        sound.Open(22050, true);
        Assert.True(effect.LoadFile("EnemyHit.wav"));
        // A missing file fails to load, and so does a WAV file loaded as a module.
        Assert.False(missing.LoadFile("missing.wav"));
        Assert.False(new HekkusModule().LoadFile("beep.wav"));

        // PlaySfx returns -1 for an effect that did not load, while two plays of the same effect
        // take channels 0 and 1.
        Assert.Equal(-1, sound.PlaySfx(missing));
        Assert.Equal(0, sound.PlaySfx(effect));
        Assert.Equal(1, sound.PlaySfx(effect));
        Assert.Equal(2, sound.GetPlayingChannelSfx());
        // Sleeping twice the effect's length lets both channels end, so the count drops to zero.
        Thread.Sleep(400);                                  // the placeholder lasts 200 ms
        Assert.Equal(0, sound.GetPlayingChannelSfx());
        sound.Close();
        // After Close, PlaySfx returns -1 even for an effect that did load.
        Assert.Equal(-1, sound.PlaySfx(effect));
    }
}
