/*
 * Builds a 64 by 64 tileable blue-noise table once, on the first read of Texels, by running Ranks
 * with seeds 1 and 2 and packing both rank orderings into each texel. Ranks works through Set,
 * which adds or removes a wrapped Gaussian in a shared energy field. It also uses Extreme, which
 * scans that field for the densest dot or the emptiest gap.
 */
namespace TaldaNex.RayTracing;

using System;

public static class BlueNoise
{
    public const int Size = 64;
    const int Count = Size * Size;
    const int Mask = Size - 1;

    static readonly Lazy<uint[]> s_texels = new Lazy<uint[]>(() =>
    {
        var xRank = Ranks(1);
        var yRank = Ranks(2);
        var texels = new uint[Count];
        for (int i = 0; i < Count; i++)
        {
            // The low 16 bits hold the first rank and the high 16 bits the second, each scaled to
            // the middle of its slot: rank 0 gives 8 and rank 4095 gives 65528.
            texels[i] = (uint)(xRank[i] * 16 + 8 | yRank[i] * 16 + 8 << 16);
        }
        return texels;
    });

    public static uint[] Texels => s_texels.Value;

    // Void-and-cluster on a toroidal Gaussian kernel (sigma 1.5); returns each cell's
    // rank so the pattern grows cell by cell and stays evenly spread for any prefix
    // of the sequence
    public static int[] Ranks(int seed)
    {
        var kernel = new float[Count];
        for (int dy = 0; dy < Size; dy++)
        {
            for (int dx = 0; dx < Size; dx++)
            {
                // Distances wrap around the tile, so dx 63 counts as 1 and the finished pattern
                // tiles without seams.
                int ex = Math.Min(dx, Size - dx), ey = Math.Min(dy, Size - dy);
                kernel[dy * Size + dx] = (float)Math.Exp(-(ex * ex + ey * ey) / (2 * 1.5 * 1.5));
            }
        }
        var pattern = new bool[Count];
        var energy = new float[Count];
        var random = new Random(seed);
        // This seeds 409 random dots, a tenth of the cells, and the loop retries whenever it draws
        // a cell that is already taken.
        int dots = Count / 10;
        for (int i = 0; i < dots;)
        {
            int cell = random.Next(Count);
            if (!pattern[cell])
            {
                Set(pattern, energy, kernel, cell, on: true);
                i++;
            }
        }
        for (int iterate = 0; iterate < Count; iterate++)
        {
            int tightest = Extreme(energy, pattern, set: true);
            Set(pattern, energy, kernel, tightest, on: false);
            int emptiest = Extreme(energy, pattern, set: false);
            Set(pattern, energy, kernel, emptiest, on: true);
            // If the dot just removed goes straight back into the same cell, the pattern no longer
            // changes, so the loop stops.
            if (emptiest == tightest)
                break;
        }
        var ranks = new int[Count];
        var working = (bool[])pattern.Clone();
        var remaining = (float[])energy.Clone();
        for (int rank = dots - 1; rank >= 0; rank--)
        {
            // dither, tightest first: the dots peel off in reverse rank order
            int tightest = Extreme(remaining, working, set: true);
            Set(working, remaining, kernel, tightest, on: false);
            ranks[tightest] = rank;
        }
        working = (bool[])pattern.Clone();
        remaining = (float[])energy.Clone();
        for (int rank = dots; rank < Count; rank++)
        {
            // phosphorize, emptiest first: cells fill in rank order
            int emptiest = Extreme(remaining, working, set: false);
            Set(working, remaining, kernel, emptiest, on: true);
            ranks[emptiest] = rank;
        }
        return ranks;
    }

    static void Set(bool[] pattern, float[] energy, float[] kernel, int index, bool on)
    {
        pattern[index] = on;
        float sign = on ? 1 : -1;
        int bx = index & Mask, by = index / Size;
        for (int y = 0; y < Size; y++)
        {
            // Subtracting and masking wraps the offset: y 0 with by 5 reads kernel row 59, which
            // matches row 5 because the kernel is symmetric.
            int kernelRow = (y - by & Mask) * Size, energyRow = y * Size;
            for (int x = 0; x < Size; x++)
                energy[energyRow + x] += sign * kernel[kernelRow + (x - bx & Mask)];
        }
    }

    static int Extreme(float[] energy, bool[] pattern, bool set)
    {
        int best = -1;
        float bestEnergy = set ? float.MinValue : float.MaxValue;
        for (int i = 0; i < Count; i++)
        {
            if (pattern[i] != set) continue;
            // The strict comparison keeps the lowest index on ties, and -1 is returned only when
            // no cell has the requested state.
            if (set ? energy[i] > bestEnergy : energy[i] < bestEnergy)
            {
                best = i;
                bestEnergy = energy[i];
            }
        }
        return best;
    }
}
