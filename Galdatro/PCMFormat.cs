using System.Runtime.InteropServices;

namespace Galdatro
{
	/// <summary>
	/// Windows Media Player で使用可能な非圧縮 (リニア PCM) オーディオ形式を表します。
	/// </summary>
	public struct PCMFormat
	{
		/// <summary>
		/// サンプリング レートを表します。
		/// </summary>
		private int samplesPerSec;

		/// <summary>
		/// サンプル ビットの深さを表します。
		/// </summary>
		private short bitsPerSample;

		/// <summary>
		/// サウンド カードに送信されるサウンドのチャネル数を指定します。
		/// </summary>
		private short channels;

		internal unsafe PCMFormat(tWAVEFORMATEX* pWaveFormat)
		{
			// Reads nChannels, nSamplesPerSec and wBitsPerSample; the block size and byte rate are
			// derived again later.
			samplesPerSec = (int)pWaveFormat->nSamplesPerSec;
			bitsPerSample = (short)pWaveFormat->wBitsPerSample;
			channels = (short)pWaveFormat->nChannels;
		}

		/// <summary>
		/// 新しいインスタンスを作成します。
		/// </summary>
		/// <param name="samplesPerSec">サンプリング レートを表します。</param>
		/// <param name="bitsPerSample">サンプル ビットの深さを表します。</param>
		/// <param name="channels">サウンド カードに送信されるサウンドのチャネル数を指定します。</param>
		public PCMFormat(int samplesPerSec, short bitsPerSample, short channels)
		{
			this.samplesPerSec = samplesPerSec;
			this.bitsPerSample = bitsPerSample;
			this.channels = channels;
		}

		/// <summary>
		/// サンプリング レートを取得します。
		/// </summary>
		public int SamplesPerSec { get { return samplesPerSec; } }

		/// <summary>
		/// サンプル ビットの深さを取得します。
		/// </summary>
		public short BitsPerSample { get { return bitsPerSample; } }

		/// <summary>
		/// サウンド カードに送信されるサウンドのチャネル数を取得します。
		/// </summary>
		public short Channels { get { return channels; } }

		/// <summary>
		/// ブロック サイズを取得します。
		/// </summary>
		public short BlockAlign { get { return (short)(channels * bitsPerSample / 8); } }

		/// <summary>
		/// 新しいメディア サンプルの秒当たりの平均算出速度を取得します。
		/// </summary>
		public int AvgBytesPerSec { get { return (short)(channels * bitsPerSample / 8) * samplesPerSec; } }

		/// <summary>
		/// 現在のインスタンスが、指定したインスタンスと等しいかどうかを判断します。<br />
		/// ただし、サンプリング レートの比較は無視します。
		/// </summary>
		/// <param name="format">比較対象のインスタンス。</param>
		/// <returns>サンプリング レートの値を無視して、等しければ真。それ以外は偽。</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		public bool Equals(PCMFormat format, [MarshalAs(UnmanagedType.U1)] bool ignoreSampleRate)
		{
			// Channels and bit depth must always match; the sample rate is compared only when
			// ignoreSampleRate is false.
			if (format.channels == channels && format.bitsPerSample == bitsPerSample)
			{
				if (ignoreSampleRate || format.samplesPerSec == samplesPerSec) return true;
			}
			return false;
		}

		/// <summary>
		/// 現在のインスタンスが、指定したインスタンスと等しいかどうかを判断します。
		/// </summary>
		/// <param name="format">比較対象のインスタンス。</param>
		/// <returns>指定したインスタンスと等しければ真。それ以外は偽。</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		public bool Equals(PCMFormat format)
		{
			return format.channels == channels
				&& format.bitsPerSample == bitsPerSample
				&& format.samplesPerSec == samplesPerSec;
		}

		/// <summary>
		/// 現在のインスタンスが、指定したインスタンスと等しいかどうかを判断します。
		/// </summary>
		/// <param name="obj">比較対象のインスタンス。</param>
		/// <returns>指定したインスタンスと等しければ真。それ以外は偽。</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		public override bool Equals(object obj)
		{
			// Null or an object of another type is not equal.
			return (obj is PCMFormat) ? Equals((PCMFormat)obj) : false;
		}

		/// <summary>
		/// Writes every field of the structure, including wFormatTag = 1 (PCM) and cbSize = 0, so
		/// the target needs no prior initialisation; the same pointer is returned for chaining.
		/// </summary>
		internal unsafe tWAVEFORMATEX* ToWAVEFORMATEX(tWAVEFORMATEX* pWaveFormat)
		{
			int blockAlign = (short)(channels * bitsPerSample / 8);
			pWaveFormat->nSamplesPerSec = (uint)samplesPerSec;
			pWaveFormat->wBitsPerSample = (ushort)bitsPerSample;
			pWaveFormat->nChannels = (ushort)channels;
			pWaveFormat->nBlockAlign = (ushort)blockAlign;
			pWaveFormat->nAvgBytesPerSec = (uint)(blockAlign * samplesPerSec);
			pWaveFormat->wFormatTag = 1;	// WAVE_FORMAT_PCM
			pWaveFormat->cbSize = 0;

			return pWaveFormat;
		}
	}	// public struct PCMFormat
}	// namespace Galdatro
