// Stand-in for the Vortice.XInput package (not served by any registry), written for this project.
// No controller can be read on this machine: GetState always answers False (not connected).
// Only the members the engine calls; the button bits keep XInput's values.
namespace Vortice.XInput;

[Flags]
public enum GamepadButtons : ushort
{
    None = 0, DPadUp = 0x1, DPadDown = 0x2, DPadLeft = 0x4, DPadRight = 0x8, Start = 0x10, Back = 0x20,
    LeftThumb = 0x40, RightThumb = 0x80, LeftShoulder = 0x100, RightShoulder = 0x200, A = 0x1000, B = 0x2000, X = 0x4000, Y = 0x8000
}

public struct Gamepad
{
    public GamepadButtons Buttons;
    public byte LeftTrigger;
    public byte RightTrigger;
    public short LeftThumbX;
    public short LeftThumbY;
    public short RightThumbX;
    public short RightThumbY;
}

public struct State
{
    public uint PacketNumber;
    public Gamepad Gamepad;
}

public static class XInput
{
    public static bool GetState(uint userIndex, out State state)
    {
        state = default;
        return false;
    }
}
