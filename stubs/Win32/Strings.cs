// Stand-in for the ANSI string functions of kernel32 and user32 that the host calls, and
// GlobalFree for the strings that Marshal.StringToHGlobalAnsi hands out.
using System;
using System.Runtime.InteropServices;

internal partial class Module1
{
	public static unsafe int lstrlenA(sbyte* p0)
	{
		int n = 0;
		if (p0 != null)
		{
			while (p0[n] != 0)
			{
				n++;
			}
		}
		return n;
	}

	public static unsafe sbyte* lstrcpyA(sbyte* p0, sbyte* p1)
	{
		return lstrcpynA(p0, p1, lstrlenA(p1) + 1);
	}

	/// <summary>
	/// Copies at most p2 - 1 characters and always ends the copy with NUL.
	/// </summary>
	public static unsafe sbyte* lstrcpynA(sbyte* p0, sbyte* p1, int p2)
	{
		int i = 0;
		for (; i < p2 - 1 && p1[i] != 0; i++)
		{
			p0[i] = p1[i];
		}
		if (p2 > 0)
		{
			p0[i] = 0;
		}
		return p0;
	}

	public static unsafe sbyte* CharNextA(sbyte* p0)
	{
		return *p0 == 0 ? p0 : p0 + 1;
	}

	public static unsafe void* GlobalFree(void* p0)
	{
		Marshal.FreeHGlobal(new IntPtr(p0));
		return null;
	}
}
