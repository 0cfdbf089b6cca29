/*
 * Holds descriptive metadata of a source as plain settable properties, with no validation.
 */
using System;
using System.Runtime.InteropServices;

#pragma warning disable 1591

namespace Galdatro
{
	/// <summary>
	/// 音源のメタデータを表します。
	/// </summary>
	public class ReaderMetadata
	{
		/// <summary>
		/// Each field stays null, zero or false until its property is set.
		/// </summary>
		private string author;
		private string copyright;
		private int bitrate;
		private TimeSpan duration;
		private bool seekable;
		private string title;

		public string Author { get { return author; } set { author = value; } }
		public string Copyright { get { return copyright; } set { copyright = value; } }
		public int Bitrate { get { return bitrate; } set { bitrate = value; } }
		public TimeSpan Duration { get { return duration; } set { duration = value; } }
		/// <summary>
		/// The flag is marshalled as a single byte in both directions.
		/// </summary>
		public bool Seekable { [return: MarshalAs(UnmanagedType.U1)] get { return seekable; } [param: MarshalAs(UnmanagedType.U1)] set { seekable = value; } }
		public string Title { get { return title; } set { title = value; } }
	}	// public class ReaderMetadata
}	// namespace Galdatro
