// Stand-in for the C runtime heap of the host image (operator new as afh and @new, delete, malloc,
// free). The decompiled 32-bit code keeps pointers in 4-byte slots, so every block comes from one
// region that mmap maps below 2 GB. Freed blocks are kept by size and handed out again.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

internal partial class Module1
{
	[DllImport("libc", EntryPoint = "mmap")]
	static extern IntPtr LowMap(IntPtr addr, UIntPtr length, int prot, int flags, int fd, IntPtr offset);

	// PROT_READ | PROT_WRITE; MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT.
	const int LowProtection = 3, LowFlags = 0x62, LowRegionSize = 64 << 20, LowHeader = 16;
	static long s_LowNext, s_LowEnd;
	static readonly Dictionary<uint, Stack<long>> s_LowFree = new Dictionary<uint, Stack<long>>();

	static unsafe void* LowAlloc(uint size)
	{
		size = (size + 15u) & ~15u;
		lock (s_LowFree)
		{
			if (s_LowEnd == 0)
			{
				s_LowNext = (long) LowMap(IntPtr.Zero, (UIntPtr) LowRegionSize, LowProtection, LowFlags, -1, IntPtr.Zero);
				if (s_LowNext == -1)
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

	public static unsafe void* afh(uint p0) { return LowAlloc(p0); }

	public static unsafe void* @new(uint p0) { return LowAlloc(p0); }

	public static unsafe void* malloc(uint p0) { return LowAlloc(p0); }

	public static unsafe void delete(void* p0) { LowFree(p0); }

	public static unsafe void free(void* p0) { LowFree(p0); }
}
