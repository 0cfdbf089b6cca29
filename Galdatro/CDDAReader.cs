/*
 * Reads a CD track through a device handle and a table of contents held in unmanaged memory.
 * TryOpen turns any constructor exception into null. Starting runs ReadingThreadProc on a
 * background thread, stopping joins it, and seeking replaces startPosition under a lock on the
 * instance.
 */
using System;
using System.Threading;
using System.Runtime.InteropServices;
using static Galdatro.Win32Members;

namespace Galdatro
{
	public sealed unsafe partial class CDDAReader : BaseReader
	{
		public static CDDAReader TryOpen(string filePath, IEffector[] effectors, IPrimaryWriter writer)
		{
			try
			{
				return new CDDAReader(filePath, effectors, writer);
			}
			catch (Exception)
			{
				return null;
			}
		}

		public static CDDAReader TryOpen(string filePath, IEffector effector, IPrimaryWriter writer)
		{
			return TryOpen(filePath, new IEffector[] { effector }, writer);
		}

		protected override sealed void DisposeImpl(bool disposing)
		{
			try
			{
				// Stop runs only on explicit disposal, while the buffer and handle are released on
				// either path.
				if (disposing) Stop();
				IntPtr toc = (IntPtr)pToc;

				if (toc != IntPtr.Zero)
				{
					Marshal.FreeHGlobal(toc);
					pToc = null;
				}

				void* hObject = hCD;

				if (hObject != null)
				{
					CloseHandle(hObject);
					hCD = null;
				}
			}
			finally
			{ base.DisposeImpl(disposing); }
		}

		protected override sealed void OnStartReading()
		{
			readingThread = new Thread(ReadingThreadProc);
			try
			{
				readingThread.IsBackground = true;
				readingThread.Name = "readingThread";
				readingThread.Start();
			}
			catch (Exception)
			{
				// Clearing the field keeps OnStopReading from joining a thread that never started.
				readingThread = null;
				throw;
			}
		}

		protected override sealed void OnStopReading()
		{
			Thread thread = readingThread;

			if (thread != null)
			{
				thread.Join();
				readingThread = null;
			}
		}

		protected override sealed void OnSeek(TimeSpan seekTo)
		{
			lock (this)
				startPosition = GetSectorIndex(seekTo.Hours, seekTo.Minutes, seekTo.Seconds, 0);
		}

		private void ResetStreamAttribute()
		{
			ReaderMetadata metadata = new ReaderMetadata();
			metadata.Bitrate = 1411200;

			// Entries are eight bytes apart, so the track's length is the gap to the next entry.
			byte* current = (byte*)pToc + trackNumber * 8;
			byte* next = (byte*)pToc + (trackNumber + 1) * 8;

			// Bytes 0 to 3 weigh 270000, 4500, 75 and 1 frames, and dividing by 75 gives whole
			// seconds: next minute 5 minus current minute 2 gives 13500 frames, or 180 seconds.
			metadata.Duration = new TimeSpan(((next[1] * 4500L) - (current[1] * 4500L) -
				current[2] * 75L + next[2] * 75L - current[0] * 270000L + next[0] * 270000L -
				current[3] + next[3]) / 75L * TimeSpan.TicksPerSecond);

			metadata.Seekable = true;

			SetMetadata(metadata);
		}

		private void* hCD;
		private _CDROM_TOC* pToc;
		private int trackNumber;
		private Thread readingThread;
		private long startPosition;
	}
}
