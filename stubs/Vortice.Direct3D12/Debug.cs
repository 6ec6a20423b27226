// Stand-in for the Vortice.Direct3D12 package, written for this project: the debug layer and info
// queue the device host asks for. D3D12GetDebugInterface refuses (see D3D12.cs), so none exists.
using SharpGen.Runtime;
using static Vortice.Direct3D12.D3D12;

namespace Vortice.Direct3D12.Debug;

public enum MessageSeverity { Corruption, Error, Warning, Info, Message }
public enum MessageId { }

public struct Message
{
    public MessageSeverity Severity;
    public MessageId Id;
    public string Description;
}

public class ID3D12Debug(IntPtr nativePtr) : ComObject(nativePtr)
{
    public void EnableDebugLayer() => throw NoDevice();
}

public class ID3D12InfoQueue(IntPtr nativePtr) : ComObject(nativePtr)
{
    public ulong NumStoredMessages => throw NoDevice();
    public Message GetMessage(ulong messageIndex) => throw NoDevice();
}
