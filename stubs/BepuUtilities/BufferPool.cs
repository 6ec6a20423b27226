// Stand-in for the BepuUtilities package, written for this project. It holds only the BufferPool the
// engine creates and clears; the BepuPhysics stand-in keeps its memory in managed objects and Jitter2,
// so the pool hands out no buffers.
namespace BepuUtilities.Memory;

/// <summary>The pool a simulation is created with; nothing is drawn from it here.</summary>
public class BufferPool
{
    public BufferPool(int minimumBlockAllocationSize = 131072, int expectedPooledResourceCount = 16) { }

    /// <summary>Returns every block to the system; there are none to return.</summary>
    public void Clear() { }
}
