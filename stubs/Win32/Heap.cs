// Stand-in for the C runtime heap of the host image (operator new, delete, malloc,
// free). The decompiled 32-bit code keeps pointers in 4-byte slots, so every block comes from one
// region that mmap maps below 2 GB: it is asked for at an address hint below 2 GB, which x86-64
// and aarch64 kernels both honour where that range is free (MAP_32BIT alone works on x86-64 only),
// and a region that does not end below 2 GB counts as a failure. Freed blocks are kept by size and
// handed out again.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

internal partial class Module1
{
	[DllImport("libc", EntryPoint = "mmap")]
	static extern IntPtr LowMap(IntPtr addr, UIntPtr length, int prot, int flags, int fd, IntPtr offset);

	// PROT_READ | PROT_WRITE; MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT. The hint, 1.5 GB, lies above
	// the range where x86-64 kernels put MAP_32BIT maps (Mono's own code among them).
	const int LowProtection = 3, LowFlags = 0x62, LowRegionSize = 64 << 20, LowHeader = 16, LowHint = 0x60000000;
	static long s_LowNext, s_LowEnd;
	static readonly Dictionary<uint, Stack<long>> s_LowFree = new Dictionary<uint, Stack<long>>();

	static unsafe void* LowAlloc(uint size)
	{
		size = (size + 15u) & ~15u;
		lock (s_LowFree)
		{
			if (s_LowEnd == 0)
			{
				// The kernel places the region at the hint where that range is free; a region
				// placed elsewhere must still end below 2 GB.
				s_LowNext = (long) LowMap((IntPtr) LowHint, (UIntPtr) LowRegionSize, LowProtection, LowFlags, -1, IntPtr.Zero);
				if (s_LowNext == -1 || s_LowNext + LowRegionSize > 0x80000000L)
				{
					throw new OutOfMemoryException();
				}
				s_LowEnd = s_LowNext + LowRegionSize;
			}
			byte* p;
			Stack<long> free;
			if (s_LowFree.TryGetValue(size, out free) && free.Count > 0)
			{
				p = (byte*) free.Pop();
			}
			else
			{
				if (s_LowNext + LowHeader + size > s_LowEnd)
				{
					return null;
				}
				p = (byte*) (s_LowNext + LowHeader);
				*(uint*) (p - LowHeader) = size;
				s_LowNext += LowHeader + size;
			}
			for (uint i = 0; i < size; i++)
			{
				p[i] = 0;
			}
			return p;
		}
	}

	static unsafe void LowFree(void* p)
	{
		if (p == null)
		{
			return;
		}
		uint size = *(uint*) ((byte*) p - LowHeader);
		lock (s_LowFree)
		{
			Stack<long> free;
			if (!s_LowFree.TryGetValue(size, out free))
			{
				s_LowFree[size] = free = new Stack<long>();
			}
			free.Push((long) p);
		}
	}

	public static unsafe void* @new(uint p0) { return LowAlloc(p0); }

	public static unsafe void* malloc(uint p0) { return LowAlloc(p0); }

	public static unsafe void delete(void* p0) { LowFree(p0); }

	public static unsafe void free(void* p0) { LowFree(p0); }
}
