// Stand-in for the Vortice.Direct3D12 package, written for this project: the debug layer and info
// queue the device host asks for. The stand-in device has neither: D3D12GetDebugInterface refuses
// (see D3D12.cs) and the device is no info queue, so these are never obtained.
using SharpGen.Runtime;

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
    public void EnableDebugLayer() => throw new NotSupportedException();
}

public class ID3D12InfoQueue(IntPtr nativePtr) : ComObject(nativePtr)
{
    public ulong NumStoredMessages => throw new NotSupportedException();
    public Message GetMessage(ulong messageIndex) => throw new NotSupportedException();
}
