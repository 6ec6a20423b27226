// Stand-in for the Vortice.XInput package (not served by any registry), written for this project.
// No controller can be read on this machine: GetState always answers False (not connected).
// Only the members the engine calls; the engine reads the button bits as its own GamepadControl
// values, which keep XInput's.
namespace Vortice.XInput;

[Flags]
public enum GamepadButtons : ushort { }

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
