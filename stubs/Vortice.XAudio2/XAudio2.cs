// Stand-in for the package Vortice.XAudio2 (+ Vortice.XAudio2.Fx), written for this project.
// It holds only the types and members the engine's GameAudioPlayer and StreamingMusic call.
// No audio device is rebuilt here: XAudio2Create fails as it does on a machine with no audio
// output, so no voice ever exists and the engine's fail-soft path runs. WaveFormat and
// AudioStreamCategory come from the real Vortice.DirectX package.
using SharpGen.Runtime;
using Vortice.Multimedia;

namespace Vortice.XAudio2
{
    public static class XAudio2
    {
        // ERROR_NOT_FOUND: no audio endpoint to open.
        internal static Exception NoDevice() =>
            new SharpGenException(new Result(unchecked((int)0x80070490)), "No audio device is available.", null);

        /// <summary>
        /// Throws on every call, even where audio hardware is present, so no IXAudio2 is ever made.
        /// The real function builds the engine without opening an output device, which is first
        /// needed when a mastering voice is created.
        /// </summary>
        public static IXAudio2 XAudio2Create(ProcessorSpecifier processor = ProcessorSpecifier.Processor1, bool registerCallback = true) =>
            throw NoDevice();
    }

    public enum ProcessorSpecifier : uint { Processor1 = 1 }

    [Flags]
    public enum BufferFlags : uint { None = 0, EndOfStream = 0x40 }

    // The classes below wrap a native voice that this stand-in never creates; every member fails
    // like a call on a lost device.
    public class IXAudio2 : ComObject
    {
        internal IXAudio2(IntPtr pointer) : base(pointer) { }
        public IXAudio2MasteringVoice CreateMasteringVoice(int inputChannels, int inputSampleRate, AudioStreamCategory category, string deviceId) => throw XAudio2.NoDevice();
        public IXAudio2SubmixVoice CreateSubmixVoice(int inputChannels, int inputSampleRate) => throw XAudio2.NoDevice();
        public IXAudio2SourceVoice CreateSourceVoice(WaveFormat sourceFormat) => throw XAudio2.NoDevice();
    }

    public class IXAudio2Voice : ComObject
    {
        internal IXAudio2Voice(IntPtr pointer) : base(pointer) { }
        public float Volume => throw XAudio2.NoDevice();
        public Result SetVolume(float volume) => throw XAudio2.NoDevice();
        public Result SetOutputVoices(params VoiceSendDescriptor[] sendList) => throw XAudio2.NoDevice();
        public Result SetOutputMatrix(IXAudio2Voice destinationVoice, uint sourceChannels, uint destinationChannels, float[] levelMatrix) => throw XAudio2.NoDevice();
        public void GetOutputMatrix(IXAudio2Voice destinationVoice, uint sourceChannels, uint destinationChannels, float[] levelMatrix) => throw XAudio2.NoDevice();
        public Result SetEffectChain(params EffectDescriptor[] effectDescriptors) => throw XAudio2.NoDevice();
        public Result EnableEffect(int effectIndex) => throw XAudio2.NoDevice();
        public Result DisableEffect(int effectIndex) => throw XAudio2.NoDevice();
        public Result SetEffectParameters<T>(int effectIndex, T parameters) where T : unmanaged => throw XAudio2.NoDevice();
    }

    public class IXAudio2MasteringVoice : IXAudio2Voice
    {
        internal IXAudio2MasteringVoice(IntPtr pointer) : base(pointer) { }
    }

    public class IXAudio2SubmixVoice : IXAudio2Voice
    {
        internal IXAudio2SubmixVoice(IntPtr pointer) : base(pointer) { }
    }

    public class IXAudio2SourceVoice : IXAudio2Voice
    {
        internal IXAudio2SourceVoice(IntPtr pointer) : base(pointer) { }
        public VoiceState State => throw XAudio2.NoDevice();
        public VoiceState StateNoSamplesPlayed => throw XAudio2.NoDevice();
        public Result Start() => throw XAudio2.NoDevice();
        public Result Stop() => throw XAudio2.NoDevice();
        public Result SubmitSourceBuffer(AudioBuffer buffer) => throw XAudio2.NoDevice();
        public Result SetSourceSampleRate(uint newSourceSampleRate) => throw XAudio2.NoDevice();
    }

    /// <summary>
    /// Holds only two of the native voice state's fields; the real one also reports the context
    /// pointer of the buffer currently playing.
    /// </summary>
    public struct VoiceState
    {
        public uint BuffersQueued;
        public ulong SamplesPlayed;
    }

    public struct VoiceSendDescriptor
    {
        public IXAudio2Voice OutputVoice;
    }

    public class EffectDescriptor
    {
        public EffectDescriptor(ComObject effect, int outputChannelCount = 1)
        {
            Effect = effect;
            OutputChannelCount = outputChannelCount;
        }
        public ComObject Effect { get; set; }
        public bool InitialState { get; set; } = true;
        public int OutputChannelCount { get; set; }
    }

    public class AudioBuffer
    {
        public AudioBuffer(IntPtr dataPointer, uint sizeInBytes, BufferFlags flags = BufferFlags.EndOfStream)
        {
            AudioDataPointer = dataPointer;
            AudioBytes = sizeInBytes;
            Flags = flags;
        }
        public BufferFlags Flags { get; set; }
        public uint AudioBytes { get; set; }
        public IntPtr AudioDataPointer { get; set; }
        public uint LoopCount { get; set; }
    }
}

namespace Vortice.XAudio2.Fx
{
    public static class Fx
    {
        /// <summary>
        /// Always throws here. The real reverb factory makes its effect object without needing a
        /// voice or an audio device.
        /// </summary>
        public static ComObject XAudio2CreateReverb() => throw XAudio2.NoDevice();
    }

    // XAUDIO2FX_REVERB_PARAMETERS, field for field.
    public struct ReverbParameters
    {
        public float WetDryMix;
        public uint ReflectionsDelay;
        public byte ReverbDelay, RearDelay, SideDelay, PositionLeft, PositionRight, PositionMatrixLeft, PositionMatrixRight;
        public byte EarlyDiffusion, LateDiffusion, LowEQGain, LowEQCutoff, HighEQGain, HighEQCutoff;
        public float RoomFilterFreq, RoomFilterMain, RoomFilterHF, ReflectionsGain, ReverbGain, DecayTime, Density, RoomSize;
        public bool DisableLateField;
    }
}
