/*
 * Wraps the native FlinkLib.dll functions that open a link with communication settings (speed,
 * character length, parity, stop bits) and then transfer files, read status and exchange date,
 * disk and system information. Callers use the static methods of Api and pass the parameter
 * classes declared here. Each Api method turns a parameter object into a fixed-size byte array
 * through inCall and calls the matching import in dllApi. For reads, it decodes the array the DLL
 * filled back into the caller's object. FLKOpen returns an IntPtr, and every other call takes an
 * IntPtr named hPort. Every wrapper catches exceptions from the call, shows them in a message box
 * and returns Def.FLK_NG, or a zero pointer for FLKOpen.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace Calib
{
    /// <summary>
    /// MoFlinkLibNet itself holds no fields. Everything is reached through its nested types, and
    /// the methods of Api, inCall and dllApi are all static.
    /// </summary>
    public class MoFlinkLibNet
    {
        public MoFlinkLibNet(){}

       #region [Def]

        /// <summary>
        /// Constant codes passed to and returned by the Api methods. Values of different groups
        /// overlap: 1 is FLK_B1200, FLK_CHAR7, FLK_STOP1, FLK_PARI_ODD, FLK_MODE_HT and
        /// FLK_GET_MODE. A value therefore only has meaning in the argument or field it is used
        /// for, and the compiler cannot catch a constant from the wrong group because all of them
        /// are plain integers. FLK_B1200 to FLK_B115K are the codes 1 to 8, not the bit rates
        /// themselves.
        /// </summary>
        public class Def
        {
            /// <summary>
            /// FUNCTION_UNSUPPORT is negative like FLK_NG and FLK_PRM, and nothing here returns it.
            /// The FLK_A_* masks are single bits that combine with | and are tested with &amp;;
            /// FLK_A_NORMAL is zero, so it is matched by equality, not by &amp;. The
            /// FLK_CLOSE_FORMAT codes step by 0x100 per letter, from 0xdc00 for A to 0xf500 for Z,
            /// followed by 0xf600 and 0xf700. Because these exceed short.MaxValue, the unchecked
            /// casts store them as negative Int16 values, so 0xdc00 becomes -9216.
            /// </summary>
            public const int FUNCTION_UNSUPPORT = -6;
            #region [FileAtr]
            /// <summary>NormalBitマスク</summary>
            public const byte FLK_A_NORMAL = 0b00000000;
            /// <summary>ReadOnlyBitマスク</summary>
            public const byte FLK_A_RDONLY = 0b00000001;
            /// <summary>HiddenBitマスク</summary>
            public const byte FLK_A_HIDDEN = 0b00000010;
            /// <summary>SystemBitマスク</summary>
            public const byte FLK_A_SYSTEM = 0b00000100;
            /// <summary>VolumeIDBitマスク</summary>
            public const byte FLK_A_VOLID = 0b00001000;
            /// <summary>Directoryビットマスク</summary>
            public const byte FLK_A_SUBDIR = 0b00010000;
            /// <summary>Archiveビットマスク</summary>
            public const byte FLK_A_ARCH = 0b00100000;
            #endregion
            #region [関数の戻り値]
            /// <summary>関数終了時に戻る正常終了を表すコード</summary>
            public const int FLK_OK = 0;
            /// <summary>パラメータエラー</summary>
            public const int FLK_PRM = -2;
            /// <summary>関数終了時に戻る異常終了を表すコード</summary>
            public const int FLK_NG = -1;
            #endregion
            #region [NewEndCode]
            /// <summary>リモートコマンド正常終了時のコード</summary>
            public const int FLK_COMMAND_END = 0;
            /// <summary>リモートコマンド異常終了時のコード</summary>
            public const int FLK_COMMAND_ERROR = 1;
            /// <summary>PC RUN終了時のコード</summary>
            public const int FLK_STATUS_CHANGE1 = 2;
            /// <summary>PROGRAM/HT RUN終了時のコード</summary>
            public const int FLK_STATUS_CHANGE2 = 3;
            #endregion
            #region [Speed]
            /// <summary>1200 bps</summary>
            public const Int16 FLK_B1200 = 1;
            /// <summary>2400 bps</summary>
            public const Int16 FLK_B2400 = 2;
            /// <summary>4800 bps</summary>
            public const Int16 FLK_B4800 = 3;
            /// <summary>9600 bps</summary>
            public const Int16 FLK_B9600 = 4;
            /// <summary>19K bps</summary>
            public const Int16 FLK_B19K = 5;
            /// <summary>38K bps</summary>
            public const Int16 FLK_B38K = 6;
            /// <summary>57K bps</summary>
            public const Int16 FLK_B57K = 7;
            /// <summary>115K bps</summary>
            public const Int16 FLK_B115K = 8;
            #endregion
            #region [Length]
            /// <summary>7 bit</summary>
            public const Int16	FLK_CHAR7	=	1;		
            /// <summary>8 bit</summary>
            public const Int16	FLK_CHAR8	=	2;		
            #endregion
            #region [Stop Bit]
            /// <summary>1 bit</summary>
            public const Int16	FLK_STOP1	=	1;		
            /// <summary>2 bit</summary>
            public const Int16	FLK_STOP2	=	2;		
            #endregion
            #region [Parity]
            ///<summary> 奇数(Odd)モード </summary>
            public const Int16	FLK_PARI_ODD	=	1;		
            ///<summary> 偶数(Even)モード </summary>
            public const Int16	FLK_PARI_EVN	=	2;		
            ///<summary> 無しモード </summary>
            public const Int16	FLK_PARI_NON	=	3;
            #endregion
            #region [HT-Mode, PC-Mode]
            ///<summary> PROGRAM/HTモードでオープンする</summary>
            public const Int16	FLK_MODE_HT		=	1;		
            ///<summary> PC RUN 用のモードでオープンする </summary>
            public const Int16	FLK_MODE_PC		=	2;		
            #endregion
            #region [再帰指定]
            ///<summary> 指定ディレクトリのみ </summary>
            public const Int16	FLK_TRANS_NORMAL	=	1;		
            ///<summary> 再帰指定 </summary>
            public const Int16	FLK_TRANS_RECURSIVE =	2;		
            #endregion
            #region [ファイル保護性]
            ///<summary> ファイル更新有効 </summary>
            public const Int16	FLK_PROTECT_VALID   =	1;		
            ///<summary> ファイル更新無効 </summary>
            public const Int16	FLK_PROTECT_INVALID =	2;		
            #endregion
            #region [グラフ名称]
            ///<summary> パスで指定する </summary>
            public const Int16	FLK_GRAPH_NM_PATH	=	1;		
            ///<summary> ファイル名で指定する </summary>
            public const Int16	FLK_GRAPH_NM_FILE	=	2;		
            #endregion
            #region [MemCard挿抜通知引数]
            ///<summary> 通常終了 </summary>
            public const Int16	FLK_CLOSE_NORMAL	=	0x0000;
            ///<summary> A:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_A	=	unchecked((short)0xdc00);
            ///<summary> B:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_B	=	unchecked((short)0xdd00);
            ///<summary> C:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_C	=	unchecked((short)0xde00);
            ///<summary> D:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_D	=	unchecked((short)0xdf00);
            ///<summary> E:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_E	=	unchecked((short)0xe000);
            ///<summary> F:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_F	=	unchecked((short)0xe100);
            ///<summary> G:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_G	=	unchecked((short)0xe200);
            ///<summary> H:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_H	=	unchecked((short)0xe300);
            ///<summary> I:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_I	=	unchecked((short)0xe400);
            ///<summary> J:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_J	=	unchecked((short)0xe500);
            ///<summary> K:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_K	=	unchecked((short)0xe600);
            ///<summary> L:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_L	=	unchecked((short)0xe700);
            ///<summary> M:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_M	=	unchecked((short)0xe800);
            ///<summary> N:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_N	=	unchecked((short)0xe900);
            ///<summary> O:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_O	=	unchecked((short)0xea00);
            ///<summary> P:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_P	=	unchecked((short)0xeb00);
            ///<summary> Q:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_Q	=	unchecked((short)0xec00);
            ///<summary> R:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_R	=	unchecked((short)0xed00);
            ///<summary> S:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_S	=	unchecked((short)0xee00);
            ///<summary> T:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_T	=	unchecked((short)0xef00);
            ///<summary> U:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_U	=	unchecked((short)0xf000);
            ///<summary> V:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_V	=	unchecked((short)0xf100);
            ///<summary> W:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_W	=	unchecked((short)0xf200);
            ///<summary> X:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_X	=	unchecked((short)0xf300);
            ///<summary> Y:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_Y	=	unchecked((short)0xf400);
            ///<summary> Z:が抜かれている </summary>
            public const Int16	FLK_CLOSE_FORMAT_Z	=	unchecked((short)0xf500);
            ///<summary> 電装が電源断になっている </summary>
            public const Int16	FLK_CLOSE_PWROFF	=	unchecked((short)0xf600);		
            ///<summary> Resetが操作された </summary>
            public const Int16	FLK_CLOSE_RESET		=	unchecked((short)0xf700);		
            #endregion
            #region [FLK_Request]
            ///<summary> FLKFileSend() から発行されたもの </summary>
            public const Int16	FLK_SND_EXEC		=	1;	
            ///<summary> FLKFileRecv() から発行されたもの </summary>
            public const Int16	FLK_RCV_EXEC		=	2;	
            ///<summary> FLKFileAdd() FDATA の送信 </summary>
            public const Int16	FLK_ADDSND_EXEC		=	3;		
            ///<summary> FLKFileAdd() FDATA の受信 </summary>
            public const Int16	FLK_ADDRCV_EXEC		=	4;		
            ///<summary> FLKFileDelete() から発行されたもの </summary>
            public const Int16	FLK_DELETE_EXEC		=	5;		
            ///<summary> FLKDeleteReceive() から応答されたもの </summary>
            public const Int16	FLK_DELETE_RECV		=	6;		
            ///<summary> FLKFileMove() から発行されたもの </summary>
            public const Int16	FLK_MOVE_EXEC		=	7;		
            ///<summary> FLKMoveReceive() から応答されたもの </summary>
            public const Int16	FLK_MOVE_RECV		=	8;		
            ///<summary> FLKMakeDirReceive() から応答したもの </summary>
            public const Int16	FLK_MAKEDIR_RECV	=	9;		
            ///<summary> FLKDateTime() から発行されたもの </summary>
            public const Int16	FLK_DATETIME_EXEC	=	10;		
            ///<summary> FLKDateTimeReceive() から応答されたもの </summary>
            public const Int16	FLK_DATETIME_RECV	=	11;		
            ///<summary> FLKDateTimeSend() から応答したもの </summary>
            public const Int16	FLK_DATETIME_SEND	=	12;		
            ///<summary> FLKMessageSend() から応答したもの </summary>
            public const Int16	FLK_MESSAGE_RECV	=	13;		
            ///<summary> FLKBuzzerSend() から応答したもの </summary>
            public const Int16	FLK_BUZZER_RECV		=	14;		
            ///<summary> FLKGetFileInfoEx() から応答したもの </summary>
            public const Int16	FLK_GETFILEINFO_RECV=	15;		
            ///<summary> FLKSetFileInfoEx() から応答したもの </summary>
            public const Int16	FLK_SETFILEINFO_RECV=	16;		
            ///<summary> FLKGetDiskInfo() から応答したもの </summary>
            public const Int16	FLK_GETDISKINFO_RECV=	17;		
            #endregion
            #region [ステータステスト値]
            ///<summary> 通信中 </summary>
            public const short FLK_STATUS_RUNNING = 1;
            ///<summary> 正常終了 </summary>
            public const short FLK_STATUS_END = 2;
            ///<summary> 異常終了 </summary>
            public const short FLK_STATUS_ERROR = 3;
            #endregion
            //------コマンド・コード------
            #region [システムコマンド]
            ///<summary> PCからファイル転送情報の送る </summary>
            public const byte    FLK_CMD_FSEND_TINFO	= 0x01;
            ///<summary> PCからファイル情報を送る時（送信の場合） </summary>
            public const byte    FLK_CMD_FSEND_FINFO	= 0x02;
            ///<summary> PCへファイル情報を送る事を要求する </summary>
            public const byte    FLK_CMD_FRECV_TREQ		= 0x03;
            ///<summary> 既存ファイルへデータの追加 </summary>
            public const byte    FLK_CMD_FADD		= 0x04;
            ///<summary> ファイルデータ </summary>
            public const byte    FLK_CMD_FDATA		= 0x05;
            ///<summary> ファイルの削除 </summary>
            public const byte    FLK_CMD_FDEL		= 0x06;
            ///<summary> ファイル名の変更（移動） </summary>
            public const byte    FLK_CMD_FMOV		= 0x07;
            ///<summary> ディレクトリを作る </summary>
            public const byte    FLK_CMD_MAKEDIR		= 0x08;
            ///<summary> 装置内時計の設定 </summary>
            public const byte    FLK_CMD_TIME_SET	= 0x09;
            ///<summary> 装置内時計の取得 </summary>
            public const byte    FLK_CMD_TIME_GET	= 0x0A;
            ///<summary> 表示機能（モード）の設定/取得 </summary>
            public const byte	FLK_CMD_DISP		= 0x0B;
            ///<summary> ブザーの駆動の設定/取得 </summary>
            public const byte	FLK_CMD_BEEP		= 0x0C;
            ///<summary> ファイル情報の取得 </summary>
            public const byte	FLK_CMD_FINFO_GET	= 0x0D;
            ///<summary> ファイル情報の設定 </summary>
            public const byte	FLK_CMD_FINFO_SET	= 0x0E;
            ///<summary> ディスク情報 </summary>
            public const byte	FLK_CMD_DINFO_GET	= 0x0F;
            ///<summary> システム情報の取得 </summary>
            public const byte	FLK_CMD_SYS_GET		= 0x10;
            ///<summary> ユーザーアプリの実行終了を通知 </summary>
	        public const byte	FLK_CMD_IDLE		= 0x11;
	        ///<summary> ユーザーアプリの正常終了を通知 </summary>
	        public const byte	FLK_CMD_END			= 0x12;
            #endregion

            #region [FLKCmdRecv,FLKIdle]
            ///<summary> 一連の通信が終了した </summary>
            public const short	FLK_RECV_END	=	1;		
            ///<summary> 次のコマンドを待っている </summary>
            public const short	FLK_RECV_IDLE	=	2;		
            #endregion
            #region [FLKDatetimeMode]
            ///<summary> 装置日付時刻の取得 </summary>
            public const short	FLK_GET_MODE	=	1;		
            ///<summary> 装置日付時刻の設定 </summary>
            public const short	FLK_SET_MODE	=	2;		
            #endregion
            #region [FLKGetFileInfoEx mode]
            ///<summary> 最初のファイル情報を取得 </summary>
            public const short	FLK_GET_FIRST	=	1;		
            ///<summary> 次のファイル情報を取得 </summary>
            public const short	FLK_GET_NEXT	=	2;		
            #endregion

            #region drive
            ///<summary> ディスクは正常 </summary>
            public const byte FLK_DINFO_NORMAL  = 0;
            ///<summary> 未フォーマット </summary>
            public const byte	FLK_DINFO_NOFMT = 1;		
            ///<summary> ディスクは無い </summary>
            public const byte	FLK_DINFO_NODISK = 2;		
            #endregion
        }
       #endregion

        #region [class FLK_RSPRM]
        /// <summary>
        /// Settings handed to FLKOpen. The class is never marshalled directly, so StructLayout
        /// plays no part here. inCall.FLK_RSPRMToByteBuf writes the four Int16 fields in
        /// declaration order into an 8-byte buffer: speed at 0, length at 2, parity at 4 and
        /// stop_bit at 6. The zero defaults match none of the Def codes for these groups, so each
        /// field has to be set before use.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
		public class FLK_RSPRM
		{
			/// <summary>
			/// Size of the buffer FLKOpen allocates. It must equal the sum of the field sizes (4 ×
			/// 2 = 8); a smaller value makes Array.Copy throw ArgumentException inside FLKOpen's
			/// try.
			/// </summary>
			public int lengths{get{return 8;}}
			/// <summary>
			/// One of Def.FLK_B1200 through FLK_B115K.
			/// </summary>
			public Int16	speed		= 0;
			/// <summary>
			/// Def.FLK_CHAR7 or FLK_CHAR8.
			/// </summary>
			public Int16	length		= 0;
			/// <summary>
			/// Def.FLK_PARI_ODD, FLK_PARI_EVN or FLK_PARI_NON.
			/// </summary>
			public Int16	parity		= 0;
			/// <summary>
			/// Def.FLK_STOP1 or FLK_STOP2.
			/// </summary>
			public Int16	stop_bit	= 0;
		};
		#endregion

        #region [class FLK_STATUS]
        /// <summary>
        /// Progress snapshot filled by Api.FLKReadStatus and decoded from a 532-byte buffer. status
        /// sits at 0 and function at 2 as Int16, and FileName takes 256 two-byte characters from 4
        /// to 515. total_size, total_count, file_size and file_count follow as Int32 at 516, 520,
        /// 524 and 528.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class FLK_STATUS
        {
            /// <summary>
            /// 2 + 2 + 256 × 2 + 4 × 4 = 532. ByteBufToFLK_STATUS reads exactly this many bytes, so
            /// a smaller value makes it throw.
            /// </summary>
            public int length{get{return 532;}}
            /// <summary> 現在の状態 </summary>
            public Int16	status = 0;
            /// <summary> 現在実行している機能 </summary>
            public Int16	function = 0;		
            /// <summary> 処理を行っているファイル名 </summary>
            public char[]	FileName = new char[256];
            /// <summary> 総データ容量 </summary>
            public int	total_size = 0;
            /// <summary> 総ファイル数 </summary>
            public int	total_count = 0;
            /// <summary> 実行しているファイルのファイルサイズ </summary>
            public int	file_size = 0;
            /// <summary> 現在のファイルの位置 </summary>
            public int	file_count = 0;		
        };
        #endregion

        #region [FLK_ERRINFO]
        /// <summary>
        /// Error details filled by FLKReadErrStat: kind, command, category and detail as single
        /// bytes at offsets 0 to 3, then biosStat as an Int32 at offset 4.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class FLK_ERRINFO
        {
            /// <summary>
            /// 4 × 1 + 4 = 8 bytes, matching the offsets read by ByteBufToFLK_ERRINFO.
            /// </summary>
            public int length{get{return 8;}}
            /// <summary> 通信又はリモートアナライザの種別 </summary>
            public Byte	kind = 0;
            /// <summary> 通信に使用していたコマンドの種別 </summary>
            public Byte	command = 0;
            /// <summary> 装置から返されたエラー種別 </summary>
            public Byte	category = 0;
            /// <summary> 装置から返されたエラー詳細 </summary>
            public Byte	detail = 0;
            /// <summary> BIOSコマンドのエラーコード </summary>
            public int	biosStat = 0;	
        };
        #endregion

        #region [FLK_DATATIME]
        /// <summary>
        /// Date and time laid out as day, month, year, sec, min, hour, one byte each except the
        /// two-byte year at offsets 2 and 3. FLKMakeDir and FLKDateTime in set mode encode it with
        /// FLK_DATETIMEToByteBuf. FLKDateTime in get mode decodes it with ByteBufToFLK_DATETIME,
        /// and both converters use the same 7-byte layout.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class FLK_DATETIME
        {
            /// <summary>
            /// 1 + 1 + 2 + 1 + 1 + 1 = 7. The converters place fields by hand, so no alignment
            /// padding is inserted before year.
            /// </summary>
            public int length{get{return 7;}}
            /// <summary> 日 </summary>
            public Byte	day = 0;
            /// <summary> 月 </summary>
            public Byte	month = 0;
            /// <summary> 年 </summary>
            public Int16	year = 0;
            /// <summary> 秒 </summary>
            public Byte	sec = 0;
            /// <summary> 分 </summary>
            public Byte	min = 0;
            /// <summary> 時 </summary>
            public Byte	hour;	
		};
        #endregion

        #region [FLK_FINFOEX]
        /// <summary>
        /// One file entry, read by FLKGetFileInfoEx and written by FLKSetFileInfoEx. In the
        /// 524-byte buffer: name takes 256 two-byte characters at 0 to 511, then day 512, month
        /// 513, year 514 to 515, sec 516, min 517, hour 518, size as Int32 at 519 to 522, and atr
        /// at 523. size starts at an odd offset, so the layout has no padding.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class FLK_FINFOEX
        {
            /// <summary>
            /// 512 + 6 + 4 + 1 = 524. Both converters index name for exactly 256 entries, so
            /// assigning a shorter array to name makes them throw IndexOutOfRangeException.
            /// </summary>
            public int length{get{return 524;}}
            /// <summary> ファイル名 </summary>
            public char[] name = new char[256];
            /// <summary> 日 </summary>
            public Byte	day = 0;
            /// <summary> 月 </summary>
            public Byte	month = 0;
            /// <summary> 年 </summary>
            public Int16	year = 0;
            /// <summary> 秒 </summary>
            public Byte	sec = 0;
            /// <summary> 分 </summary>
            public Byte	min = 0;
            /// <summary> 時 </summary>
            public Byte	hour = 0;
            /// <summary> ファイルサイズ </summary>
            public int	size = 0;
            /// <summary> ビットフィールド（属性ビット） </summary>
            public Byte	atr = 0;
        };
        #endregion

        #region [FLK_DINFO]
        /// <summary>
        /// Drive capacity and state from FLKGetDiskInfo: size and freex as Int32 at 0 and 4, and
        /// the status byte at 8. status can be compared with Def.FLK_DINFO_NORMAL, FLK_DINFO_NOFMT
        /// and FLK_DINFO_NODISK.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class FLK_DINFO
        {
            /// <summary>
            /// 4 + 4 + 1 = 9 bytes.
            /// </summary>
            public int length{get{return 9;}}
            /// <summary> ディスクのサイズ </summary>
            public int	size = 0;
            /// <summary> 空き容量 </summary>
            public int	freex = 0;
            /// <summary> ドライブの状態 </summary>
            public Byte	status = 0;
        };
        #endregion

        #region [FLK_SYSINFO]
        /// <summary>
        /// Device identification from FLKGetSysInfo: id as Int16 at 0, ftpver at 2, the three code
        /// bytes at 3 to 5, and model at 6.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class FLK_SYSINFO
        {
            /// <summary>
            /// 2 + 1 + 3 + 1 = 7. ByteBufToFLK_SYSINFO walks code by its own Length, so a longer
            /// code array would push model past the end of the buffer and throw.
            /// </summary>
            public int length{get{return 7;}}
            /// <summary> 装置ID</summary>
            public Int16	id = 0;
            /// <summary> FTPプロトコルVer.</summary>
            public Byte	ftpver = 0;
            /// <summary> FlinkLib Ver.</summary>
            public Byte[]	code= new Byte[3];
            /// <summary> 装置タイプ</summary>
            public Byte	model = 0;
        };
        #endregion

        #region [Function]
        /// <summary>
        /// Public entry points, all built the same way. Each sizes a byte buffer from the parameter
        /// object's length, encodes inputs before the native call or decodes outputs after it, and
        /// turns any exception into a message box plus Def.FLK_NG. Otherwise the DLL's own result
        /// is returned. The message box is modal, so a caught exception blocks the calling thread
        /// until the user closes it. The same FLK_NG comes back whether the exception was caught
        /// here or the DLL reported failure.
        /// </summary>
        public   class Api
        {
            #region [FLKOpen]
            /// <summary>
            /// Encodes rsprm into its 8-byte form and passes it, with the other arguments
            /// unchanged, to the native FLKOpen, returning its pointer. rsprm.lengths is read
            /// before the try, so a null rsprm throws NullReferenceException out of the method
            /// instead of showing the message box.
            /// </summary>
            public static IntPtr FLKOpen(string device,char[] cString,FLK_RSPRM rsprm,
                Int16 mode, IntPtr hwnd, int message)
            {
                // new IntPtr() is IntPtr.Zero, which is what callers get back when an exception is
                // caught.
                IntPtr ptr = new IntPtr();
                byte[] ByteBuf = new byte[rsprm.lengths];
                try
                {
                    MoFlinkLibNet.inCall.FLK_RSPRMToByteBuf(ref rsprm, ByteBuf);
		            // mode takes Def.FLK_MODE_HT or FLK_MODE_PC. hwnd and message go to the DLL
		            // unchanged.
		            ptr = dllApi.FLKOpen(device ,cString, ByteBuf ,mode ,hwnd, message);
                }catch(Exception msg)
                {
                    // Reached for any exception, including DllNotFoundException when FlinkLib.dll
                    // cannot be loaded and EntryPointNotFoundException when an export is missing;
                    // the runtime raises either on the first call to that import.
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKOpen()");
                }
                return ptr;
            }
            #endregion

            #region [FLKFileSend]
            /// <summary>
            /// Pass-through to the native FLKFileSend. fName and dir are marshalled as ANSI strings
            /// in the system code page, and mode and protect take Def's FLK_TRANS_* and
            /// FLK_PROTECT_* codes.
            /// </summary>
            public static int FLKFileSend(IntPtr hPort,Int16 mode, string fName, string dir, Int16 protect)
            {
                // Starts as FLK_OK but is always replaced, either by the DLL result or by FLK_NG
                // in the catch.
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKFileSend(hPort,mode ,fName ,dir,protect);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKFileSend()");
                }
                return func;
            }
            #endregion

            #region [FLKFileAdd]
            /// <summary>
            /// Passes both strings unchanged to the native FLKFileAdd and returns its code, or
            /// FLK_NG after a caught exception.
            /// </summary>
            public static int FLKFileAdd(IntPtr hPort,string sfName, string rfName)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKFileAdd(hPort,sfName ,rfName);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKFileAdd()");
                }
                return func;
            }
            #endregion

            #region [FLKFileRecv]
            /// <summary>
            /// Same arguments and handling as FLKFileSend, calling the native FLKFileRecv instead.
            /// </summary>
            public static int FLKFileRecv(IntPtr hPort,Int16 mode, string fName, string dir, Int16 protect)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKFileRecv(hPort,mode,fName,dir,protect);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKFileRecv()");
                }
                return func;
            }
            #endregion

            #region [FLKClose]
            /// <summary>
            /// endKind goes to the DLL as given. Def's FLK_CLOSE_* values are Int16 and fit it
            /// without a cast.
            /// </summary>
            public static int FLKClose(IntPtr hPort, Int16 endKind)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKClose(hPort ,endKind);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKClose()");
                }
                return func;
            }
            #endregion

            #region [FLKReadErrStat]
            /// <summary>
            /// Lets the DLL write into an 8-byte array, then decodes it into errinfo. A byte array
            /// is blittable, so the marshaller pins it and the native writes land in ByteBuf
            /// itself. FLK_ERRINFO is a class, so the caller's object is filled in place. The
            /// decode runs even when func is not FLK_OK; bytes the DLL left untouched decode as
            /// zero, because the array is new.
            /// </summary>
            public static int FLKReadErrStat(IntPtr hPort, FLK_ERRINFO errinfo)
            {
                int func = Def.FLK_OK;
                // Sized from errinfo outside the try, so a null errinfo throws out of the method
                // rather than being caught.
                byte[] ByteBuf = new byte[errinfo.length];
                try
                {
                    func = dllApi.FLKReadErrStat(hPort ,ByteBuf);
                    MoFlinkLibNet.inCall.ByteBufToFLK_ERRINFO(ByteBuf, ref errinfo);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKReadErrStat()");
                }
                return func;
            }
            #endregion

            #region [FLKReadStatus]
            /// <summary>
            /// Same read pattern with the 532-byte status buffer. All 256 FileName slots are copied
            /// with no trimming, so new string(FileName) is always 256 characters long.
            /// </summary>
            public static int FLKReadStatus(IntPtr hPort, FLK_STATUS flkstatus)
            {
                int func = Def.FLK_OK;
                byte[] ByteBuf = new byte[flkstatus.length];
                try
                {
                    func = dllApi.FLKReadStatus(hPort,ByteBuf);
                    MoFlinkLibNet.inCall.ByteBufToFLK_STATUS(ByteBuf, ref flkstatus);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKReadStatus()");
                }
                return func;
            }
            #endregion

            #region [FLKIdle]
            /// <summary>
            /// Passes script to the native FLKIdle as an ANSI string and returns its code.
            /// </summary>
            public static int FLKIdle(IntPtr hPort,string script)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKIdle(hPort ,script);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKIdle()");
                }
                return func;
            }
            /// <summary>
            /// Overload for sending a null script pointer to the DLL. The NULLPtr argument is not
            /// read; IntPtr.Zero is always passed, whatever value the caller gives.
            /// </summary>
            public static int FLKIdle(IntPtr hPort,IntPtr NULLPtr)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKIdle(hPort ,System.IntPtr.Zero);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKIdle( , NULL)");
                }
                return func;
            }
            #endregion

            #region [FLK_CmdRecv]
            /// <summary>
            /// endKind is passed by reference through to the native call, so any value the DLL
            /// writes reaches the caller's variable. If an exception is caught, the method returns
            /// FLK_NG instead.
            /// </summary>
            public static int FLKCmdRecv(IntPtr hPort, ref Int16 endKind, string script)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKCmdRecv(hPort ,ref endKind ,script);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKCmdRecv()");
                }
                return func;
            }
            /// <summary>
            /// As with the FLKIdle overload, the pointer argument is not read and IntPtr.Zero is
            /// sent.
            /// </summary>
            public static int FLKCmdRecv(IntPtr hPort, ref Int16 endKind, IntPtr NULLPtr)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKCmdRecv(hPort ,ref endKind ,System.IntPtr.Zero);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKCmdRecvFLKReceiveCommand( , , NULL)");
                }
                return func;
            }
            #endregion

            #region [FLK_FileDlelete]
            /// <summary>
            /// Passes the name to the native FLKFileDelete without checks. A null string reaches
            /// the DLL as a null pointer.
            /// </summary>
            public static int FLKFileDelete(IntPtr hPort, string fName)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKFileDelete(hPort ,fName);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKFileDelete()");
                }
                return func;
            }
            #endregion

            #region [FLK_FileMove]
            /// <summary>
            /// Passes both names unchanged to the native FLKFileMove and returns its code.
            /// </summary>
            public static int FLKFileMove(IntPtr hPort, string sfName, string dfName)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKFileMove(hPort ,sfName ,dfName);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKFileMove()");
                }
                return func;
            }
            #endregion

            #region [FLK_MakeDir]
            /// <summary>
            /// Encodes datetime into 7 bytes and sends it with the directory name and the attribute
            /// byte. atr is built from Def's FLK_A_* masks, which combine as int, so for example
            /// (byte)(FLK_A_SUBDIR | FLK_A_HIDDEN) gives 0x12.
            /// </summary>
            public static int FLKMakeDir(IntPtr hPort, string mDir, FLK_DATETIME datetime, Byte atr)
            {
                int func = Def.FLK_OK;
                // datetime is read here, outside the try, so it must not be null.
                byte[] ByteBuf = new byte[datetime.length];
                try
                {
                    MoFlinkLibNet.inCall.FLK_DATETIMEToByteBuf(ref datetime, ByteBuf);
                    func = dllApi.FLKMakeDir(hPort ,mDir ,ByteBuf ,atr);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKMakeDir()");
                }
                return func;
            }
            #endregion

            #region [FLKGetFileInfoEx]
            /// <summary>
            /// mode takes Def.FLK_GET_FIRST or FLK_GET_NEXT. The DLL fills a 524-byte array that is
            /// decoded into finfoex after the call, whatever the result code. If the DLL writes
            /// nothing, finfoex becomes all zeros with a name of 256 '\0' characters.
            /// </summary>
            public static int FLKGetFileInfoEx(IntPtr hPort, Int16 mode, string fName, FLK_FINFOEX finfoex)
            {
                int func = Def.FLK_OK;
                byte[] ByteBuf = new byte[finfoex.length];
                try
                {
                    func = dllApi.FLKGetFileInfoEx(hPort ,mode ,fName ,ByteBuf);
                    MoFlinkLibNet.inCall.ByteBufToFLK_FINFOEX(ByteBuf, ref finfoex);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKGetFileInfoEx()");
                }
                return func;
            }
            #endregion

            #region [FLKSetFileInfoEx]
            /// <summary>
            /// Encodes all of finfoex, name included, before the call, so fields the caller never
            /// set are sent as zeros.
            /// </summary>
            public static int FLKSetFileInfoEx(IntPtr hPort, FLK_FINFOEX finfoex)
            {
                int func = Def.FLK_OK;
                byte[] ByteBuf = new byte[finfoex.length];
                try
                {
                    MoFlinkLibNet.inCall.FLK_FINFOEXToByteBuf(ref finfoex, ByteBuf);
                    func = dllApi.FLKSetFileInfoEx(hPort ,ByteBuf);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKSetFileInfoEx()");
                }
                return func;
            }
            #endregion

            #region [FLKDateTime]
            /// <summary>
            /// The direction depends on mode. FLK_SET_MODE encodes datetime before the call, and
            /// FLK_GET_MODE decodes into it after the call. Any other mode returns FLK_PRM without
            /// calling the DLL, so mode 3 returns -2 and leaves datetime unchanged.
            /// </summary>
            public static int FLKDateTime(IntPtr hPort, Int16 mode, FLK_DATETIME datetime)
            {
                int func = Def.FLK_OK;
                byte[] ByteBuf = new byte[datetime.length];
                try
                {
                    switch(mode)
                    {
                        case Def.FLK_SET_MODE:
                            // Encoded first because in this mode the DLL reads the buffer.
                            MoFlinkLibNet.inCall.FLK_DATETIMEToByteBuf(ref datetime, ByteBuf);
                            func = dllApi.FLKDateTime(hPort ,mode ,ByteBuf);
                            break;
                        // Decoding follows the call here, the reverse of the set case, because the
                        // DLL fills ByteBuf.
                        case Def.FLK_GET_MODE:
                            func = dllApi.FLKDateTime(hPort ,mode ,ByteBuf);
                            MoFlinkLibNet.inCall.ByteBufToFLK_DATETIME(ByteBuf, ref datetime);
                            break;
                        // Rejected before reaching native code. No message box is shown, since no
                        // exception occurs.
                        default:
                            func = Def.FLK_PRM;
                            break;
                    }
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKDateTime()");
                }
                return func;
            }
            #endregion

            #region [FLKGetDiskInfo]
            /// <summary>
            /// drive is passed as a raw byte. The fresh 9-byte buffer is decoded into dinfo after
            /// the call, whatever the result code.
            /// </summary>
            public static int FLKGetDiskInfo(IntPtr hPort, Byte drive, FLK_DINFO dinfo)
            {
                int func = Def.FLK_OK;
                byte[] ByteBuf = new byte[dinfo.length];
                try
                {
                    func = dllApi.FLKGetDiskInfo(hPort ,drive ,ByteBuf);
                    MoFlinkLibNet.inCall.ByteBufToFLK_DINFO(ByteBuf, ref dinfo);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKGetDiskInfo()");
                }
                return func;
            }
            #endregion

            #region [FLKGetSysInfo]
            /// <summary>
            /// Reads 7 bytes into sysinfo. The existing code array is filled element by element
            /// rather than replaced, so references the caller holds to it see the new bytes.
            /// </summary>
            public static int FLKGetSysInfo(IntPtr hPort, FLK_SYSINFO sysinfo)
            {
                int func = Def.FLK_OK;
                byte[] ByteBuf = new byte[sysinfo.length];
                try
                {
                    func = dllApi.FLKGetSysInfo(hPort ,ByteBuf);
                    MoFlinkLibNet.inCall.ByteBufToFLK_SYSINFO(ByteBuf, ref sysinfo);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKGetSysInfo()");
                }
                return func;
            }
            #endregion

            #region [FLKMsgSend]
            /// <summary>
            /// The exception variable is named msgex because the parameter msg already uses that
            /// name in the same scope.
            /// </summary>
            public static int FLKMsgSend(IntPtr hPort, string msg)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKMsgSend(hPort ,msg);
                }catch(Exception msgex)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msgex.ToString(),"Info FLKMsgSend()");
                }
                return func;
            }
            #endregion

            #region [FLKBeep]
            /// <summary>
            /// Takes only the handle and returns the DLL code, or FLK_NG after a caught exception.
            /// </summary>
            public static int FLKBeep(IntPtr hPort)
            {
                int func = Def.FLK_OK;
                try
                {
                    func = dllApi.FLKBeep(hPort);
                }catch(Exception msg)
                {
                    func = Def.FLK_NG;
                    System.Windows.Forms.MessageBox.Show(msg.ToString(),"Info FLKBeep()");
                }
                return func;
            }
            #endregion
        }
        #endregion

        #region [Invoke from Byte array]
        /// <summary>
        /// Hand-written converters between the parameter classes and the flat buffers the DLL reads
        /// and writes. Each walks an index through the buffer in field order, and these offsets
        /// define the layout. Multi-byte numbers go through BitConverter, which uses the machine's
        /// byte order, while characters are split or joined low byte first. The ref on each class
        /// parameter is not needed to fill it, because the methods change fields of the object
        /// rather than replace it.
        /// </summary>
        private class inCall
        {
            public inCall(){}
            /// <summary>
            /// Writes speed, length, parity and stop_bit at offsets 0, 2, 4 and 6. Marshal.SizeOf
            /// on a boxed Int16 is 2, so each step copies the whole value; speed FLK_B9600 (4)
            /// becomes bytes 04 00 on a little-endian machine.
            /// </summary>
            public static void FLK_RSPRMToByteBuf(ref FLK_RSPRM Rsprm, byte[] ByteBuf)
            {
                int index = 0;	//バッファポインタの位置

                Array.Copy(BitConverter.GetBytes(Rsprm.speed), 0, ByteBuf, index, Marshal.SizeOf(Rsprm.speed));
                index += Marshal.SizeOf(Rsprm.speed);
                
                Array.Copy(BitConverter.GetBytes(Rsprm.length), 0, ByteBuf, index, Marshal.SizeOf(Rsprm.length));
                index += Marshal.SizeOf(Rsprm.length);

                Array.Copy(BitConverter.GetBytes(Rsprm.parity), 0, ByteBuf, index, Marshal.SizeOf(Rsprm.parity));
                index += Marshal.SizeOf(Rsprm.parity);

                Array.Copy(BitConverter.GetBytes(Rsprm.stop_bit), 0, ByteBuf, index, Marshal.SizeOf(Rsprm.stop_bit));
                // index is not read again. Its final value, 8, equals rsprm.lengths.
                index += Marshal.SizeOf(Rsprm.stop_bit);
            }
            /// <summary>
            /// Reads kind, command, category and detail as single bytes, then biosStat from offsets
            /// 4 to 7 with BitConverter.ToInt32.
            /// </summary>
            public static void ByteBufToFLK_ERRINFO(byte[] ByteBuf, ref FLK_ERRINFO errinfo)
            {
                int index = 0;
                errinfo.kind = ByteBuf[index];
                index++;

                errinfo.command = ByteBuf[index];
                index++;

                errinfo.category = ByteBuf[index];
                index++;

                errinfo.detail = ByteBuf[index];
                index++;

                errinfo.biosStat = BitConverter.ToInt32(ByteBuf, index);
                index+= 4;
            }
            /// <summary>
            /// Decodes in the order of FLK_STATUS's fields. The buffer must hold at least 532
            /// bytes, or an index or BitConverter exception is thrown partway through.
            /// </summary>
            public static void ByteBufToFLK_STATUS(byte[] ByteBuf, ref FLK_STATUS flkstatus)
            {
                int index = 0;
                flkstatus.status = BitConverter.ToInt16(ByteBuf, index);
                index += 2;

                flkstatus.function = BitConverter.ToInt16(ByteBuf, index);
                index += 2;

                // Each character is two bytes, low byte first, so bytes 41 00 give 'A'. Built by
                // hand, so this part does not depend on machine byte order.
                for(int i=0; i<256; i++)
                {
                    UInt16 tmp = ByteBuf[index++];
                    // The shift is done in int and cast back. The sum cannot overflow, since the
                    // low byte is at most 0xFF and the shifted byte at most 0xFF00.
                    tmp += (UInt16)(ByteBuf[index++] << 8);
                    flkstatus.FileName[i] = (Char)tmp;
                }

                flkstatus.total_size = BitConverter.ToInt32(ByteBuf, index);
                index += 4;

                flkstatus.total_count = BitConverter.ToInt32(ByteBuf, index);
                index += 4;

                flkstatus.file_size = BitConverter.ToInt32(ByteBuf, index);
                index += 4;

                flkstatus.file_count = BitConverter.ToInt32(ByteBuf, index);
                index += 4;
            }
            /// <summary>
            /// Byte fields are widened to Int16, so BitConverter.GetBytes yields two bytes, but
            /// only Marshal.SizeOf(field) bytes are copied: 1 for a byte field, 2 for year. On a
            /// little-endian machine the first byte is the low byte, so day 25 writes 0x19. year
            /// goes in whole at offsets 2 and 3.
            /// </summary>
            public static void FLK_DATETIMEToByteBuf(ref FLK_DATETIME datetime, byte[] ByteBuf)
            {
                int index = 0;
            
                Array.Copy(BitConverter.GetBytes((Int16)datetime.day), 0, ByteBuf, index, Marshal.SizeOf(datetime.day));
                index += Marshal.SizeOf(datetime.day);

                Array.Copy(BitConverter.GetBytes((Int16)datetime.month), 0, ByteBuf, index, Marshal.SizeOf(datetime.month));
                index += Marshal.SizeOf(datetime.month);

                Array.Copy(BitConverter.GetBytes(datetime.year), 0, ByteBuf, index, Marshal.SizeOf(datetime.year));
                index += Marshal.SizeOf(datetime.year);

                Array.Copy(BitConverter.GetBytes((Int16)datetime.sec), 0, ByteBuf, index, Marshal.SizeOf(datetime.sec));
                index += Marshal.SizeOf(datetime.sec);
			
                Array.Copy(BitConverter.GetBytes((Int16)datetime.min), 0, ByteBuf, index, Marshal.SizeOf(datetime.min));
                index += Marshal.SizeOf(datetime.min);

                Array.Copy(BitConverter.GetBytes((Int16)datetime.hour), 0, ByteBuf, index, Marshal.SizeOf(datetime.hour));
                index += Marshal.SizeOf(datetime.hour);
            }
            /// <summary>
            /// Reverse of FLK_DATETIMEToByteBuf: single bytes at 0, 1, 4, 5 and 6, and year from 2
            /// and 3.
            /// </summary>
            public static void ByteBufToFLK_DATETIME(byte[] ByteBuf, ref FLK_DATETIME datetime)
            {
                int index = 0;
                datetime.day = ByteBuf[index];
                index++;
                datetime.month = ByteBuf[index];
                index++;
                datetime.year = BitConverter.ToInt16(ByteBuf, index);
                index+= 2;
                datetime.sec = ByteBuf[index];
                index++;
                datetime.min = ByteBuf[index];
                index++;
                datetime.hour = ByteBuf[index];
                index++;
            }
            /// <summary>
            /// Writes name as 256 characters, low byte then high byte, so 'A' gives 41 00. The date
            /// fields then take one byte each through the same widen-and-copy-first-byte step as
            /// FLK_DATETIMEToByteBuf, followed by size as four bytes at 519 and atr as one byte at
            /// 523.
            /// </summary>
            public static void FLK_FINFOEXToByteBuf(ref FLK_FINFOEX finfoex, byte[] ByteBuf)
            {
                int index = 0;

                for(int i=0; i<256; i++)
                {
                    // The cast to byte keeps only bits 0 to 7 of the character; the next line
                    // stores bits 8 to 15.
                    ByteBuf[index++] = (byte)finfoex.name[i];
                    ByteBuf[index++] = (byte)(finfoex.name[i] >> 8);
                }

                Array.Copy(BitConverter.GetBytes((Int16)finfoex.day), 0, ByteBuf, index, Marshal.SizeOf(finfoex.day));
                index += Marshal.SizeOf(finfoex.day);

                Array.Copy(BitConverter.GetBytes((Int16)finfoex.month), 0, ByteBuf, index, Marshal.SizeOf(finfoex.month));
                index += Marshal.SizeOf(finfoex.month);

                Array.Copy(BitConverter.GetBytes(finfoex.year), 0, ByteBuf, index, Marshal.SizeOf(finfoex.year));
                index += Marshal.SizeOf(finfoex.year);

                Array.Copy(BitConverter.GetBytes((Int16)finfoex.sec), 0, ByteBuf, index, Marshal.SizeOf(finfoex.sec));
                index += Marshal.SizeOf(finfoex.sec);

                Array.Copy(BitConverter.GetBytes((Int16)finfoex.min), 0, ByteBuf, index, Marshal.SizeOf(finfoex.min));
                index += Marshal.SizeOf(finfoex.min);

                Array.Copy(BitConverter.GetBytes((Int16)finfoex.hour), 0, ByteBuf, index, Marshal.SizeOf(finfoex.hour));
                index += Marshal.SizeOf(finfoex.hour);

                // size is an int, so Marshal.SizeOf gives 4 and the full GetBytes result is
                // copied.
                Array.Copy(BitConverter.GetBytes(finfoex.size), 0, ByteBuf, index, Marshal.SizeOf(finfoex.size));
                index += Marshal.SizeOf(finfoex.size);
            
                Array.Copy(BitConverter.GetBytes((Int16)finfoex.atr), 0, ByteBuf, index, Marshal.SizeOf(finfoex.atr));
                index += Marshal.SizeOf(finfoex.atr);
            }
            /// <summary>
            /// Mirror of FLK_FINFOEXToByteBuf reading the same offsets, so the two converters and
            /// the length of 524 have to change together.
            /// </summary>
            public static void ByteBufToFLK_FINFOEX(byte[] ByteBuf, ref FLK_FINFOEX finfoex)
            {
                int index = 0;
                for(int i=0; i<256; i++)
                {
                    UInt16 tmp = ByteBuf[index++];
                    tmp += (UInt16)(ByteBuf[index++] << 8);
                    finfoex.name[i] = (Char)tmp;
                }

                finfoex.day = ByteBuf[index];
                index++;

                finfoex.month = ByteBuf[index];
                index++;

                finfoex.year = BitConverter.ToInt16(ByteBuf, index);
                index+= 2;

                finfoex.sec = ByteBuf[index];
                index++;

                finfoex.min = ByteBuf[index];
                index++;

                finfoex.hour = ByteBuf[index];
                index++;

                finfoex.size = BitConverter.ToInt32(ByteBuf, index);
                index+= 4;

                finfoex.atr = ByteBuf[index];
                index++;
            }
            /// <summary>
            /// size and freex as Int32 at 0 and 4, status as a single byte at 8.
            /// </summary>
            public static void ByteBufToFLK_DINFO(byte[] ByteBuf, ref FLK_DINFO dinfo)
            {
                int index = 0;
                dinfo.size = BitConverter.ToInt32(ByteBuf, index);
                index+= 4;

                dinfo.freex = BitConverter.ToInt32(ByteBuf, index);
                index+= 4;

                dinfo.status = ByteBuf[index];
                index++;
            }
            /// <summary>
            /// code is filled one byte at a time for its own Length, which is 3 for the default
            /// array, so model lands at offset 6.
            /// </summary>
            public static void ByteBufToFLK_SYSINFO(byte[] ByteBuf, ref FLK_SYSINFO sysinfo)
            {
                int index = 0;
                sysinfo.id = BitConverter.ToInt16(ByteBuf, index);
                index+= 2;

                sysinfo.ftpver = ByteBuf[index];
                index++;

                for(int i=0; i<sysinfo.code.Length; i++)
                {
                    sysinfo.code[i] = ByteBuf[index];
                    index++;
                }

                sysinfo.model = ByteBuf[index];
                index++;
            }
        }
        #endregion

        #region [DLLImport]
        /// <summary>
        /// P/Invoke declarations, each resolved from FlinkLib.dll when first called. No CharSet is
        /// given, so string and char parameters use the default ANSI marshalling. byte[] parameters
        /// are blittable and pinned, so the DLL reads and writes the managed arrays directly. No
        /// CallingConvention is given either, so the default Winapi (stdcall on Windows) applies
        /// and the native exports have to match it.
        /// </summary>
        private class dllApi
        {
            #region [function]
            /// <summary>
            /// cString is a char array. As a non-blittable array it is copied in only by default,
            /// so changes the DLL makes to it are not copied back.
            /// </summary>
            [DllImport("FlinkLib.dll")]
		    public static extern IntPtr FLKOpen(string device, char [] cString, byte[] rsprm,
			    Int16 mode, IntPtr hwnd, int message);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKFileSend(IntPtr hPort, Int16 mode, string fName, 
                string dir, Int16 protect);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKFileAdd(IntPtr hPort, string sfName, string rfName);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKFileRecv(IntPtr hPort, Int16 mode, string fName, 
                string dir, Int16 protect);
            /// <summary>
            /// endKind is 16 bits, matching Def's FLK_CLOSE_* codes.
            /// </summary>
            [DllImport("FlinkLib.dll")]
            public static extern int FLKClose(IntPtr hPort, Int16 endKind);
            /// <summary>
            /// The 8-byte array is written by the DLL and read back by ByteBufToFLK_ERRINFO.
            /// </summary>
            [DllImport("FlinkLib.dll")]
            public static extern int FLKReadErrStat(IntPtr hPort, byte[] errinfo);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKReadStatus(IntPtr hPort, byte[] flkstatus);
            /// <summary>
            /// Two imports of the same export: one passes script as an ANSI string, the other a raw
            /// pointer, which Api uses to send a null.
            /// </summary>
            [DllImport("FlinkLib.dll")]
            public static extern int FLKIdle(IntPtr hPort, string script);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKIdle(IntPtr hPort, IntPtr NULLPtr);
            /// <summary>
            /// ref Int16 marshals as a pointer to a 16-bit value, so the DLL can write to the
            /// caller's variable.
            /// </summary>
            [DllImport("FlinkLib.dll")]
            public static extern int FLKCmdRecv(IntPtr hPort, ref Int16 endKind, string script);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKCmdRecv(IntPtr hPort, ref Int16 endKind, IntPtr NULLPtr);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKFileDelete(IntPtr hPort, string fName);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKFileMove(IntPtr hPort, string sfName, string dfName);
            /// <summary>
            /// datetime is the 7-byte FLK_DATETIME form, and atr is a single attribute byte.
            /// </summary>
            [DllImport("FlinkLib.dll")]
            public static extern int FLKMakeDir(IntPtr hPort, string mDir, byte[] datetime, byte atr);
            /// <summary>
            /// finfoex is the 524-byte buffer that the DLL fills.
            /// </summary>
            [DllImport("FlinkLib.dll")]
            public static extern int FLKGetFileInfoEx(IntPtr hPort, Int16 mode, string fName, byte[] finfoex);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKSetFileInfoEx(IntPtr hPort, byte[] finfoex);
            /// <summary>
            /// The same array is input or output depending on mode.
            /// </summary>
            [DllImport("FlinkLib.dll")]
            public static extern int FLKDateTime(IntPtr hPort, Int16 mode, byte[] datetime);
            /// <summary>
            /// drive is passed as a plain byte, and dinfo is the 9-byte buffer.
            /// </summary>
            [DllImport("FlinkLib.dll")]
            public static extern int FLKGetDiskInfo(IntPtr hPort, Byte drive, byte[] dinfo);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKGetSysInfo(IntPtr hPort, byte[] sysinfo);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKMsgSend(IntPtr hPort, string msg);
            [DllImport("FlinkLib.dll")]
            public static extern int FLKBeep(IntPtr hPort);
            #endregion
        }
        #endregion
    }
}
