// Stand-in for DirectSound 8 (dsound.dll), a sound device. dsound.DirectSoundCreate8 gives a device
// whose buffers are plain memory. A playing secondary buffer loops: its play cursor moves on in real
// time at the format's byte rate, each notification event is set as the cursor passes its offset,
// and where the environment variable GALDATRO_SOUND_OUT names a file, everything played is written
// to that WAV file in the buffer's format (the file is started anew for each secondary buffer).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using Microsoft.Win32.SafeHandles;

public unsafe struct DSBUFFERDESC
{
    public uint dwSize;
    public uint dwFlags;
    public uint dwBufferBytes;
    public uint dwReserved;
    public tWAVEFORMATEX* lpwfxFormat;
    public _GUID guid3DAlgorithm;
}

public struct DSBPOSITIONNOTIFY
{
    public uint dwOffset;
    public IntPtr hEventNotify;
}

public static unsafe class dsound
{
    public const uint DSSCL_PRIORITY = 2;
    public const uint DSBCAPS_PRIMARYBUFFER = 0x1;
    public const uint DSBCAPS_CTRLPOSITIONNOTIFY = 0x100;
    public const uint DSBCAPS_GETCURRENTPOSITION2 = 0x10000;
    public const uint DSBCAPS_GLOBALFOCUS = 0x8000;
    public const uint DSBPLAY_LOOPING = 0x1;
    public const int DSERR_INVALIDPARAM = unchecked((int)0x80070057);
    public static readonly Guid IID_IDirectSoundBuffer8 = new Guid("6825a449-7524-4d82-920f-50e36ab3ab1e");
    public static readonly Guid IID_IDirectSoundNotify = new Guid("b0210783-89cd-11d0-af08-00a0c925cd16");

    public static int DirectSoundCreate8(_GUID* device, IDirectSound8** ppDS8, IUnknown* outer)
    {
        *ppDS8 = (IDirectSound8*)ComObject.Create(new SoundDevice());
        return 0;
    }
}

public unsafe struct IDirectSound8
{
    void** lpVtbl;
    IntPtr handle;

    public int SetCooperativeLevel(HWND__* hwnd, uint level) { return 0; }

    public int CreateSoundBuffer(DSBUFFERDESC* desc, IDirectSoundBuffer** ppBuffer, IUnknown* outer)
    {
        bool primary = (desc->dwFlags & dsound.DSBCAPS_PRIMARYBUFFER) != 0;
        if (!primary && (desc->lpwfxFormat == null || desc->dwBufferBytes == 0))
            return dsound.DSERR_INVALIDPARAM;
        *ppBuffer = (IDirectSoundBuffer*)ComObject.Create(new SoundBuffer(primary, desc));
        return 0;
    }
}

/// <summary>The primary buffer: only its format is set.</summary>
public unsafe struct IDirectSoundBuffer
{
    void** lpVtbl;
    IntPtr handle;

    public int SetFormat(tWAVEFORMATEX* format)
    {
        fixed (void* p = &this) ComObject.Of<SoundBuffer>(p).format = *format;
        return 0;
    }
}

public unsafe struct IDirectSoundBuffer8
{
    void** lpVtbl;
    IntPtr handle;

    SoundBuffer Buffer { get { fixed (void* p = &this) return ComObject.Of<SoundBuffer>(p); } }

    public int Lock(uint offset, uint bytes, void** p1, uint* n1, void** p2, uint* n2, uint flags)
    {
        return Buffer.Lock(offset, bytes, p1, n1, p2, n2);
    }

    public int Unlock(void* p1, uint n1, void* p2, uint n2) { return 0; }

    public int Play(uint reserved, uint priority, uint flags) { Buffer.Play(); return 0; }

    public int Stop() { Buffer.Stop(); return 0; }

    public int SetCurrentPosition(uint position) { Buffer.cursor = (int)position; return 0; }

    public int GetCurrentPosition(uint* play, uint* write)
    {
        int cursor = Buffer.cursor;
        if (play != null) *play = (uint)cursor;
        if (write != null) *write = (uint)cursor;
        return 0;
    }
}

public unsafe struct IDirectSoundNotify
{
    void** lpVtbl;
    IntPtr handle;

    public int SetNotificationPositions(uint count, DSBPOSITIONNOTIFY* positions)
    {
        fixed (void* p = &this)
        {
            var list = new List<KeyValuePair<uint, EventWaitHandle>>();
            for (int i = 0; i < count; i++)
                list.Add(new KeyValuePair<uint, EventWaitHandle>(positions[i].dwOffset, SoundBuffer.Borrow(positions[i].hEventNotify)));
            ComObject.Of<SoundBuffer>(p).notifications = list;
        }
        return 0;
    }
}

sealed class SoundDevice : ComObject
{
}

sealed unsafe class SoundBuffer : ComObject
{
    internal tWAVEFORMATEX format;
    internal volatile int cursor;
    internal List<KeyValuePair<uint, EventWaitHandle>> notifications = new List<KeyValuePair<uint, EventWaitHandle>>();
    readonly byte* data;
    readonly int size;
    Thread player;
    volatile bool playing;
    FileStream wav;

    public SoundBuffer(bool primary, DSBUFFERDESC* desc)
    {
        if (primary) return;
        format = *desc->lpwfxFormat;
        size = (int)desc->dwBufferBytes;
        data = (byte*)Marshal.AllocHGlobal(size);
        for (int i = 0; i < size; i++) data[i] = 0;
        string path = Environment.GetEnvironmentVariable("GALDATRO_SOUND_OUT");
        if (!string.IsNullOrEmpty(path))
        {
            wav = new FileStream(path, FileMode.Create, FileAccess.Write, FileShare.ReadWrite);
            wav.Write(new byte[44], 0, 44);
            WriteWavHeader();
        }
    }

    public int Lock(uint offset, uint bytes, void** p1, uint* n1, void** p2, uint* n2)
    {
        if (offset >= size || bytes > size) return dsound.DSERR_INVALIDPARAM;
        uint first = Math.Min(bytes, (uint)size - offset);
        *p1 = data + offset;
        *n1 = first;
        if (p2 != null) *p2 = first < bytes ? data : null;
        if (n2 != null) *n2 = bytes - first;
        return 0;
    }

    public void Play()
    {
        if (playing) return;
        playing = true;
        player = new Thread(PlayerThreadProc) { IsBackground = true, Name = "dsoundStandIn" };
        player.Start();
    }

    public void Stop()
    {
        playing = false;
        Thread thread = player;
        if (thread != null && thread != Thread.CurrentThread) thread.Join();
        player = null;
    }

    void PlayerThreadProc()
    {
        var clock = Stopwatch.StartNew();
        long played = 0;
        int block = Math.Max(1, (int)format.nBlockAlign);
        while (playing)
        {
            Thread.Sleep(5);
            long due = clock.ElapsedTicks * format.nAvgBytesPerSec / Stopwatch.Frequency / block * block;
            int bytes = (int)Math.Min(due - played, size);
            if (bytes <= 0) continue;
            played = due;
            Advance(bytes);
        }
    }

    /// <summary>Plays bytes from the cursor on, setting the events whose offsets it passes.</summary>
    void Advance(int bytes)
    {
        int from = cursor;
        if (wav != null)
        {
            int first = Math.Min(bytes, size - from);
            WriteWav(data + from, first);
            if (first < bytes) WriteWav(data, bytes - first);
            WriteWavHeader();
        }
        foreach (KeyValuePair<uint, EventWaitHandle> n in notifications)
        {
            long distance = ((long)n.Key - from + size) % size;
            if (distance < bytes)
            {
                // As SetEvent on Windows, a handle the application already closed is passed over.
                try { n.Value.Set(); }
                catch (Exception) { }
            }
        }
        cursor = (from + bytes) % size;
    }

    /// <summary>An event object over a notification handle the application owns (not closed here).</summary>
    internal static EventWaitHandle Borrow(IntPtr handle)
    {
        var ev = new EventWaitHandle(false, EventResetMode.AutoReset);
        ev.SafeWaitHandle = new SafeWaitHandle(handle, false);
        return ev;
    }

    void WriteWav(byte* p, int n)
    {
        var bytes = new byte[n];
        Marshal.Copy((IntPtr)p, bytes, 0, n);
        wav.Write(bytes, 0, n);
    }

    void WriteWavHeader()
    {
        long end = wav.Position;
        int dataBytes = (int)(end - 44);
        var w = new BinaryWriter(wav);
        wav.Position = 0;
        w.Write(0x46464952); w.Write(36 + dataBytes); w.Write(0x45564157);
        w.Write(0x20746d66); w.Write(16); w.Write((short)1); w.Write((short)format.nChannels);
        w.Write((int)format.nSamplesPerSec); w.Write((int)format.nAvgBytesPerSec);
        w.Write((short)format.nBlockAlign); w.Write((short)format.wBitsPerSample);
        w.Write(0x61746164); w.Write(dataBytes);
        w.Flush();
        wav.Position = end;
        wav.Flush();
    }

    protected override void OnFinalRelease()
    {
        Stop();
        if (wav != null) wav.Dispose();
        if (data != null) Marshal.FreeHGlobal((IntPtr)data);
    }
}
