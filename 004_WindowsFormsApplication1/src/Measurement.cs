/*
 * Polls a START unit and a GOAL unit over one serial port and keeps per-pass timing tables that
 * the window reads to show elapsed times. MeasurementStart clears the tables, opens the port and
 * starts a 100 ms poll timer. On each tick, MeasureProcess sends at most one request: AN for the
 * unit clock, AL for a unit's pass count, or AT for one pass time. It then sets __CommWait until
 * the reply is processed or the 5 s timeout fires. Replies arrive on the port's event thread and
 * are handed to the window thread, where Recv_Command_Analysis updates the static measu table that
 * GetTime and the other getters read.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.IO.Ports;

namespace WindowsFormsApplication1
{
    /// <summary>
    /// MeasurementInit creates only a START and a GOAL unit; UNKNOW is what GetUnitType returns
    /// when no unit matches the number asked for.
    /// </summary>
    public enum e_UNIT_TYPE : uint
    {
        MIDDLE,
        START,
        GOAL,
        UNKNOW
    }
    
    /// <summary>
    /// An RT reply that completes a pass resets that entry to UNDISP; within this class DISP_COMP
    /// is only written through SetDispStatus.
    /// </summary>
    public enum e_DISP_STATUS : uint
    {
        UNDISP,
        DISP_COMP
    }

    /// <summary>
    /// Per-pass life cycle: an RL reply from the START unit creates entries as UNMESURE, a unit's
    /// RL pass count turns them READY_MESURE, and an RT reply stores the time and makes them
    /// MESURE_COMP. RETIRE entries are skipped when pass numbers are counted.
    /// </summary>
    public enum e_MESURE_STATUS : uint
    {
        UNMESURE,
        READY_MESURE,
        MESURE_COMP,
        RETIRE
    }

    /// <summary>
    /// Polling stage of one unit: UNRECV until AL is sent, PASSNUM after that, PASSTIME while AT
    /// requests are going out, then PASSTIME_COMP and COMP. MeasureProcess treats PASSNUM_COMP the
    /// same as PASSNUM.
    /// </summary>
    public enum e_RECV_STATUS : uint
    {
        UNRECV,
        PASSNUM,
        PASSNUM_COMP,
        PASSTIME,
        PASSTIME_COMP,
        COMP
    }
    
    /// <summary>
    /// Goes UNRECV to WAITRECV when AN is sent and to COMP when the RN reply is accepted; an RN
    /// reply is ignored in any other state.
    /// </summary>
    public enum e_BASETIME_RECV_STATUS : uint
    {
        UNRECV,
        WAITRECV,
        COMP
    }

    /// <summary>
    /// All measuring state is static, so every instance shares one port, one pair of timers and one
    /// table.
    /// </summary>
    internal class Measurement : Form1
    {
        private static SerialPort port = null;
        /// <summary>
        /// True from the moment a request is sent until its reply is analysed, the timeout fires,
        /// or an open port is closed; MeasureProcess sends nothing while it is set.
        /// </summary>
        private static bool __CommWait = false;
        /// <summary>
        /// Set by the first accepted RN reply and not cleared by MeasurementInit; GetTime needs it
        /// for a running time.
        /// </summary>
        private static bool __baseMeasureTimeCompFlag = false;
        private static e_BASETIME_RECV_STATUS __baseMeasureTimeFlag = e_BASETIME_RECV_STATUS.UNRECV;

        /// <summary>
        /// Pairs the unit clock read by AN/RN with the PC clock at the moment the reply was
        /// analysed, so GetTime can extrapolate the unit clock to now.
        /// </summary>
        struct STR_BASEMEASURETIME
        {
            public int unit_lMSec;
            public int unit_lSec;
            public DateTime pc_time;
        }

        /// <summary>
        /// One per unit. The four lists are parallel and indexed by pass entry; they grow only
        /// together, from an RL reply of the START unit, so they keep the same length.
        /// </summary>
        struct STR_MEASURE
        {
            public int Unit_No;
            public e_UNIT_TYPE Unit_Type;
            public int Pass_Num;
            public e_RECV_STATUS Recv_Status;
            public System.Collections.Generic.List<e_DISP_STATUS> Disp_Status;
            public System.Collections.Generic.List<e_MESURE_STATUS> Mesure_Status;
            public System.Collections.Generic.List<int> lMSec;
            public System.Collections.Generic.List<int> lSec;
        }

        /// <summary>
        /// Size of the receive buffer; a reply longer than this is read in parts and none of them
        /// passes the length check.
        /// </summary>
        const byte c_COMMAND_MAXSIZE = 32;
        const byte c_AL_COMMAND_A = 0x41;
        const byte c_AL_COMMAND_L = 0x4c;
        const byte c_RL_COMMAND_R = 0x52;
        const byte c_RL_COMMAND_L = 0x4c;
        /// <summary>
        /// RL reply: length byte, two command bytes, unit number, then pass count as low byte and
        /// high byte.
        /// </summary>
        const byte c_RL_COMMAND_SIZE = 0x06;
        const byte c_AT_COMMAND_A = 0x41;
        const byte c_AT_COMMAND_T = 0x54;
        const byte c_RT_COMMAND_R = 0x52;
        const byte c_RT_COMMAND_T = 0x54;
        /// <summary>
        /// RT reply: length byte, two command bytes, unit number, pass number low/high,
        /// milliseconds low/high, seconds low/high.
        /// </summary>
        const byte c_RT_COMMAND_SIZE = 0x0A;
        const byte c_AN_COMMAND_A = 0x41;
        const byte c_AN_COMMAND_N = 0x4E;
        const byte c_RN_COMMAND_R = 0x52;
        const byte c_RN_COMMAND_N = 0x4E;
        /// <summary>
        /// RN reply: length byte, two command bytes, milliseconds low/high, seconds low/high of the
        /// unit clock.
        /// </summary>
        const byte c_RN_COMMAND_SIZE = 0x07;
        /// <summary>
        /// Timer intervals are in milliseconds: one poll step every 100 ms, and 5 s to wait for a
        /// reply.
        /// </summary>
        const int       c_PROCESS_INTERVAL      = 100;
        const int       c_TIMEOUT_INTERVAL      = 5000;
        private static System.Windows.Forms.Timer tmrMesure;
        private static System.Windows.Forms.Timer tmrRecvTimeout;

        /// <summary>
        /// Index in this array is not used as the unit number; every lookup searches by Unit_No.
        /// </summary>
        private static STR_MEASURE[] measu;
        private static STR_BASEMEASURETIME baseMeasureTime;

        /// <summary>
        /// Returns MeasurementInit's result. A port that failed to open does not show here; it only
        /// leaves the timers uncreated. The timeout timer is created stopped, and the send helpers
        /// start it.
        /// </summary>
        public int MeasurementStart()
        {
            int iRetVal = 0;
            try
            {
                //////////////////////////////////////////
                // 計測情報領域の初期化     
                //////////////////////////////////////////
                iRetVal = MeasurementInit();

                //////////////////////////////////////////
                // 計測部とのシリアル通信の開始
                //////////////////////////////////////////
                port = SerialPortOpen();

                //////////////////////////////////////////
                // 送受信処理監視タイマの開始     
                //////////////////////////////////////////
                #region
                if (port != null)
                {
                    //送受信処理の確立
                    tmrMesure = new System.Windows.Forms.Timer();
                    // Windows Forms timers raise Tick on the window thread, so MeasureProcess and
                    // the reply analysis never run at the same time.
                    tmrMesure.Tick += new EventHandler(MeasureProcess);
                    tmrMesure.Interval = c_PROCESS_INTERVAL;
                    tmrMesure.Start();

                    //送受信タイムアウト処理の確立
                    tmrRecvTimeout = new System.Windows.Forms.Timer();
                    // Not started here; each send starts it, and a reply or the timeout stops it.
                    tmrRecvTimeout.Tick += new EventHandler(RecvTimeOut);
                    tmrRecvTimeout.Interval = c_TIMEOUT_INTERVAL;
                }
                #endregion
            }
            catch
            {}
            finally
            {}
            return iRetVal;
        }

        /// <summary>
        /// Stops polling first so no request goes out on a closing port. If MeasurementStart never
        /// created the timer, the Stop call throws, the catch absorbs it and the close step is not
        /// reached.
        /// </summary>
        public int MeasurementStop()
        {
            int iRetVal = 0;
            try
            {
                //////////////////////////////////////////
                // 送受信処理監視の停止     
                //////////////////////////////////////////
                #region
                tmrMesure.Stop();
                // The timeout timer is left as it is; a pending one still fires RecvTimeOut and
                // resets the poll stages.
                tmrMesure = null;
                #endregion

                //////////////////////////////////////////
                // 計測部とのシリアル通信の終了
                //////////////////////////////////////////
                iRetVal = SerialPortClose(port);
            }
            catch
            {}
            finally
            {}
            return iRetVal;
        }

        /// <summary>
        /// Throws away all pass data and the base-time state while the port and timers keep
        /// running; the next poll cycle fills the tables again from AN and AL replies.
        /// </summary>
        public int MeasurementClear()
        {
            int iRetVal = 0;
            try
            {
                iRetVal = MeasurementInit();
            }
            catch
            {}
            finally
            {}
            return iRetVal;
        }

        /// <summary>
        /// Counts table entries, two after MeasurementInit; before any init the null table throws
        /// and 0 is returned.
        /// </summary>
        public int GetUnitNumber()
        {
            int iRetVal = 0;
            try
            {
                iRetVal = measu.Count();
            }
            catch
            {}
            finally
            {}
            return iRetVal;
        }

        /// <summary>
        /// Takes the first unit whose number matches.
        /// </summary>
        public e_UNIT_TYPE GetUnitType(int paraUnitNo)
        {
            e_UNIT_TYPE eRetVal = e_UNIT_TYPE.UNKNOW;
            
            try
            {
                for (int i = 0; i <= measu.GetUpperBound(0); i++)
                {
                    if (measu[i].Unit_No == paraUnitNo)
                    {
                        eRetVal = measu[i].Unit_Type;
                        break;
                    }
                }
            }
            catch
            {}
            finally
            {}
            return eRetVal;
        }

        /// <summary>
        /// -1 means no such unit; a found unit reports 0 until its first RL reply.
        /// </summary>
        public int GetPassNumber(int paraUnitNo)
        {
            int iRetVal = -1;

            try
            {
                for (int i = 0; i <= measu.GetUpperBound(0); i++)
                {
                    if (measu[i].Unit_No == paraUnitNo)
                    {
                        iRetVal = measu[i].Pass_Num;
                        break;
                    }
                }
            }
            catch
            {}
            finally
            {}
            return iRetVal;
        }

        /// <summary>
        /// paraPassNo is a raw list index here, not the retire-skipping pass number that GetTime
        /// uses; an index past the list gives UNDISP.
        /// </summary>
        public e_DISP_STATUS GetDispStatus(int paraUnitNo, int paraPassNo)
        {
            e_DISP_STATUS eRetVal = e_DISP_STATUS.UNDISP;

            try
            {
                for (int i = 0; i <= measu.GetUpperBound(0); i++)
                {
                    if (measu[i].Unit_No == paraUnitNo)
                    {
                        if (measu[i].Disp_Status.Count > paraPassNo)
                        {
                            eRetVal = measu[i].Disp_Status[paraPassNo];
                            break;
                        }
                    }
                }
            }
            catch
            {}
            finally
            {}

            return eRetVal;
        }

        /// <summary>
        /// Always returns 0; a missing unit or an index past the list changes nothing.
        /// </summary>
        public int SetDispStatus(int paraUnitNo, int paraPassNo, e_DISP_STATUS paraSetValue)
        {
            int iRetVal = 0;

            try
            {
                for (int i = 0; i <= measu.GetUpperBound(0); i++)
                {
                    if (measu[i].Unit_No == paraUnitNo)
                    {
                        if (measu[i].Disp_Status.Count > paraPassNo)
                        {
                            measu[i].Disp_Status[paraPassNo] = paraSetValue;
                            break;
                        }
                    }
                }
            }
            catch
            {}
            finally
            {}

            return iRetVal;
        }

        /// <summary>
        /// Same raw-index lookup as GetDispStatus; out of range gives UNMESURE.
        /// </summary>
        public e_MESURE_STATUS GetMesureStatus(int paraUnitNo, int paraPassNo)
        {
            e_MESURE_STATUS eRetVal = e_MESURE_STATUS.UNMESURE;

            try
            {
                for (int i = 0; i <= measu.GetUpperBound(0); i++)
                {
                    if (measu[i].Unit_No == paraUnitNo)
                    {
                        if (measu[i].Mesure_Status.Count > paraPassNo)
                        {
                            eRetVal = measu[i].Mesure_Status[paraPassNo];
                            break;
                        }
                    }
                }
            }
            catch
            {}
            finally
            {}

            return eRetVal;
        }

        /// <summary>
        /// Returns an elapsed time as "h:mm:ss.fff", the fixed retire text, or an empty string when
        /// nothing can be computed. The requested unit's finish time and the START unit's time for
        /// the same list entry give a fixed result. With only the start known and a base time
        /// received, it gives a running time from the unit clock plus PC time since then.
        /// </summary>
        public String GetTime(int paraUnitNo, int paraPassNo)
        {
            string strRetVal = "";
            int start_Sec; int start_MSec; int unit_Sec; int unit_MSec;
            // Converts the caller's pass number to a list index of the requested unit; the same
            // index is then used for the START unit's lists.
            int iMeasureArrayPassNo = GetMeasureArrayIndex(paraUnitNo, paraPassNo);
            e_MESURE_STATUS eMesureStatusStart = e_MESURE_STATUS.UNMESURE;
            e_MESURE_STATUS eMesureStatusGoal = e_MESURE_STATUS.UNMESURE;

            start_Sec = 0; start_MSec = 0; unit_Sec = 0; unit_MSec = 0;
            try
            {
                //指定ユニットの情報を探す
                for (int i = 0; i <= measu.GetUpperBound(0); i++)
                {
                    // A negative index means the pass was not found, so both searches find nothing
                    // and the result stays empty.
                    if ((measu[i].Unit_No == paraUnitNo) && (measu[i].Mesure_Status.Count > iMeasureArrayPassNo) && (iMeasureArrayPassNo >= 0))
                    {
                        // RETIRE is recorded without leaving the loop; MESURE_COMP on a later
                        // matching unit would still override it.
                        if (measu[i].Mesure_Status[iMeasureArrayPassNo] == e_MESURE_STATUS.RETIRE)
                        {
                            eMesureStatusGoal = e_MESURE_STATUS.RETIRE;
                        }
                        if (measu[i].Mesure_Status[iMeasureArrayPassNo] == e_MESURE_STATUS.MESURE_COMP)
                        {
                            eMesureStatusGoal = e_MESURE_STATUS.MESURE_COMP;
                            unit_Sec = measu[i].lSec[iMeasureArrayPassNo];
                            unit_MSec = measu[i].lMSec[iMeasureArrayPassNo];
                            break;
                        }
                    }
                }

                //スタートの情報を探す
                for (int i = 0; i <= measu.GetUpperBound(0); i++)
                {
                    // The first START unit with a completed entry at this index supplies the start
                    // time.
                    if (measu[i].Unit_Type == e_UNIT_TYPE.START)
                    {
                        if ((measu[i].Mesure_Status.Count > iMeasureArrayPassNo) && (iMeasureArrayPassNo >= 0))
                        {
                            if (measu[i].Mesure_Status[iMeasureArrayPassNo] == e_MESURE_STATUS.MESURE_COMP)
                            {
                                eMesureStatusStart = e_MESURE_STATUS.MESURE_COMP;
                                start_Sec = measu[i].lSec[iMeasureArrayPassNo];
                                start_MSec = measu[i].lMSec[iMeasureArrayPassNo];
                                break;
                            }
                        }
                    }
                }

                /////////////////////////////////////////////////////
                // タイムの算出
                //   goalタイムがセットされていれば
                //   通常のタイム算出を行う
                /////////////////////////////////////////////////////
                if (((eMesureStatusStart == e_MESURE_STATUS.MESURE_COMP)) && (eMesureStatusGoal == e_MESURE_STATUS.MESURE_COMP))
                {
                    // Borrows one second when the milliseconds would go negative: finish 125 s 200
                    // ms and start 100 s 800 ms become 124 s 1200 ms, giving 24 s 400 ms.
                    if (unit_MSec < start_MSec)
                    {
                        unit_Sec--;
                        unit_MSec = unit_MSec + 1000;
                    }

                    int diff_MSec = unit_MSec - start_MSec;
                    int diff_Sec = unit_Sec - start_Sec;

                    // A finish earlier than the start leaves the result empty.
                    if ((diff_Sec >= 0) && (diff_MSec >= 0))
                    {
                        // Hours are not padded: 3725 s 40 ms gives "1:02:05.040".
                        int iHour = diff_Sec / (60 * 60);
                        diff_Sec = diff_Sec % (60 * 60);
                        int iSec = diff_Sec % (60);
                        int iMinute = diff_Sec / 60;

                        strRetVal = iHour.ToString() + ":" + iMinute.ToString("00") + ":" + iSec.ToString("00") + "." + diff_MSec.ToString("000");
                    }
                }
                else
                {
                    /////////////////////////////////////////////////////
                    // タイムの算出
                    //   基準タイムがセットされていれば
                    //   ローカルタイムを算出する
                    /////////////////////////////////////////////////////
                    if ((eMesureStatusStart == e_MESURE_STATUS.MESURE_COMP) && (eMesureStatusGoal != e_MESURE_STATUS.RETIRE) && (__baseMeasureTimeCompFlag == true))
                    {
                        // Uses the unit clock read by the last RN reply in place of a finish time,
                        // with the same borrow as above.
                        unit_Sec = baseMeasureTime.unit_lSec;
                        unit_MSec = baseMeasureTime.unit_lMSec;
                        if (unit_MSec < start_MSec)
                        {
                            unit_Sec--;
                            unit_MSec = unit_MSec + 1000;
                        }

                        int diff_MSec = unit_MSec - start_MSec;
                        int diff_Sec = unit_Sec - start_Sec;

                        if ((diff_Sec >= 0) && (diff_MSec >= 0))
                        {
                            //基準時刻と現在時刻のCPU時計により、考慮
                            //基準時間を算出
                            DateTime NowTime = DateTime.Now;
                            // PC time since the RN reply was analysed is added to the unit-clock
                            // difference, so the shown time advances between RN replies.
                            TimeSpan DiffTime = NowTime - baseMeasureTime.pc_time;
                            // TimeSpan.Hours excludes whole days, so only the part of the interval
                            // under 24 hours is added.
                            diff_Sec += DiffTime.Hours*3600;
                            diff_Sec += DiffTime.Minutes*60;
                            diff_Sec += DiffTime.Seconds;

                            diff_MSec += DiffTime.Milliseconds;

                            // Each millisecond part is below 1000, so the sum is below 2000 and
                            // one carry is enough.
                            if (diff_MSec >= 1000)
                            {
                                diff_MSec -= 1000;
                                diff_Sec += 1;
                            }

                            int iHour = diff_Sec / (60 * 60);
                            diff_Sec = diff_Sec % (60 * 60);
                            int iSec = diff_Sec % (60);
                            int iMinute = diff_Sec / 60;

                            strRetVal = iHour.ToString() + ":" + iMinute.ToString("00") + ":" + iSec.ToString("00") + "." + diff_MSec.ToString("000");
                        }
                    }
                    else
                    {
                        /////////////////////////////////////////////////////
                        // タイムの算出
                        //   リタイアなら固定で表示
                        /////////////////////////////////////////////////////
                        if (eMesureStatusGoal == e_MESURE_STATUS.RETIRE)
                        {
                            // A retired pass with no completed finish shows this fixed text even
                            // when no start time exists.
                            strRetVal = "--:--:--.---";
                        }
                    }
                }
            }
            catch
            {}
            finally
            {}
            return strRetVal;
        }

        /// <summary>
        /// Maps a pass number to a list index for one unit. UNMESURE and MESURE_COMP entries count
        /// as passes and advance the index; RETIRE entries advance the index without counting;
        /// READY_MESURE entries do neither. For [MESURE_COMP, RETIRE, READY_MESURE] and pass 1,
        /// entry 0 counts (count 1, index 1), entry 1 moves the index to 2, entry 2 changes
        /// nothing, so 2 is returned. -1 means no such unit or an index past the list.
        /// </summary>
        private static int GetMeasureArrayIndex(int paraUnitNo, int paraPassNo)
        {
            int iRetVal = -1;
            int iMeasureArrayPassNo = 0;
            int getCount = 0;
            try
            {
                for (int i = 0; i <= measu.GetUpperBound(0); i++)
                {
                    if (measu[i].Unit_No == paraUnitNo)
                    {
                        for (int ii = 0; ii < measu[i].Mesure_Status.Count; ii++)
                        {
                            // The loop stops on the first counted entry once the requested number
                            // of passes has been counted before it.
                            if ((measu[i].Mesure_Status[ii] == e_MESURE_STATUS.UNMESURE) ||
                              (measu[i].Mesure_Status[ii] == e_MESURE_STATUS.MESURE_COMP))
                            {
                                if (getCount == paraPassNo)
                                {
                                    break;
                                }
                                getCount++;
                                iMeasureArrayPassNo++;
                            }
                            
                            // A retired entry occupies a list slot but has no pass number, so
                            // later passes shift one slot to the right.
                            if (measu[i].Mesure_Status[ii] == e_MESURE_STATUS.RETIRE)
                            {
                                iMeasureArrayPassNo++;
                            }
                        }

                        // Running off the end without room left gives -1.
                        if (measu[i].Mesure_Status.Count <= iMeasureArrayPassNo)
                        {
                            iMeasureArrayPassNo = -1;
                        }

                        // Set on each matching unit, so with repeated unit numbers the last one
                        // wins.
                        iRetVal = iMeasureArrayPassNo;
                    }
                }

            }
            catch
            {}
            finally
            {}

            return iRetVal;
        }

        private int MeasurementInit()
        {
            int iRetVal = 0;
            try
            {
                //START、GOALを前提に作る
                measu = new STR_MEASURE[2];
                // Unit 0 is the START and unit 1 the GOAL; Pass_Num starts at 0 and the lists
                // start empty until an RL reply from the START unit sizes them.
                measu[0].Unit_No = 0;
                measu[0].Unit_Type = e_UNIT_TYPE.START;
                measu[1].Unit_No = 1;
                measu[1].Unit_Type = e_UNIT_TYPE.GOAL;

                for (int i = 0; i <= measu.GetUpperBound(0); i++)
                {
                    measu[i].Recv_Status = e_RECV_STATUS.UNRECV;
                    measu[i].lSec = new System.Collections.Generic.List<int>();
                    measu[i].lMSec = new System.Collections.Generic.List<int>();
                    measu[i].Disp_Status = new System.Collections.Generic.List<e_DISP_STATUS>();
                    measu[i].Mesure_Status = new System.Collections.Generic.List<e_MESURE_STATUS>();
                }

                // Makes the next poll request the unit clock again. The -1 values stand until an
                // RN reply replaces them; __baseMeasureTimeCompFlag is not reset.
                __baseMeasureTimeFlag = e_BASETIME_RECV_STATUS.UNRECV;
                baseMeasureTime.unit_lMSec = -1;
                baseMeasureTime.unit_lSec = -1;
            }
            catch
            {}
            finally
            {}

            return iRetVal;
        }

        /// <summary>
        /// Opens the port named in the application settings at 9600 baud, 8 data bits, no parity,
        /// one stop bit. It returns null on any failure, in which case MeasurementStart starts no
        /// timers.
        /// </summary>
        private SerialPort SerialPortOpen()
        {
            try
            {
                // If a port is already open it is closed first, so that reopening the port does not
                // fail as already in use.
                if (port != null)
                {
                    if (port.IsOpen == true)
                    {
                        port.Close();
                    }
                    port = null;
                }

                //シリアルポートの確立
                port = new SerialPort(
                       Properties.Settings.Default.PortName, 
                       9600, 
                       Parity.None, 
                       8, 
                       StopBits.One);

                // The handler is attached before Open so no incoming byte is missed; the send
                // helpers later raise the threshold to the expected reply length.
                port.DataReceived += new SerialDataReceivedEventHandler(SerialPort_DataReceived);
                port.ReceivedBytesThreshold = 1;
            
                port.Open();
                // DTR and RTS are raised only after the port is open.
                port.DtrEnable = true;
                port.RtsEnable = true;
            }
            catch
            {
                // On failure, any half-opened port is closed and the field cleared so the caller
                // sees null.
                if (port != null)
                {
                    if (port.IsOpen == true)
                    {
                        port.Close();
                    }
                    port = null;
                }

            }
            finally
            {}

            return port;
        }

        /// <summary>
        /// The parameter hides the static field, and the field keeps its closed port object.
        /// Returns 1 only if Close throws.
        /// </summary>
        private int SerialPortClose(SerialPort port)
        {
            int iRetVal = 0;
            try
            {
                if (port != null)
                {
                    if (port.IsOpen == true)
                    {
                        port.Close();
                        // Only an open port clears the wait flag; a pending timeout still runs.
                        __CommWait = false;
                    }
                }
            }
            catch
            {
                iRetVal = 1;
            }
            finally
            {}
            return iRetVal;
        }

        /// <summary>
        /// A reply is accepted only when the number of bytes read equals its own first byte, which
        /// holds the frame length. A short or merged read is left unanalysed, and the timeout then
        /// clears the pending state. Reads are capped at 32 bytes. The reply is analysed on the
        /// window's thread, where the timers and the display read the same tables.
        /// </summary>
        private static void SerialPort_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            int iRetVal = 0;
            try
            {
                // Runs on the serial port's event thread, not the window thread.
                SerialPort port = (SerialPort)sender;

                byte[] recvData = new byte[c_COMMAND_MAXSIZE];
                // Takes whatever is buffered up to 32 bytes; the threshold set by the last send
                // normally makes this one complete reply.
                int intDataNum = port.Read(recvData, 0, c_COMMAND_MAXSIZE);

                if (intDataNum == recvData[0])        //確かに受信したらタイマ停止
                {
                    // The reply is handed to the first open Form1 so analysis, timer stops and
                    // table writes happen on the window thread. The return value set inside is not
                    // used afterwards.
                    Application.OpenForms.OfType<Form1>().First().BeginInvoke(new Action(() =>
                    {
                        tmrRecvTimeout.Stop();
                        iRetVal = Recv_Command_Analysis(recvData, intDataNum);
                        __CommWait = false;
                    }));
                }

                // Every read, accepted or not, is also written to the console as Shift_JIS text.
                string strTmp = Encoding.GetEncoding("Shift_JIS").GetString(recvData, 0, intDataNum);
                Console.WriteLine(strTmp);
            }
            catch
            {}
            finally
            {}
        }

        /// <summary>
        /// Recognises a reply only when both command bytes and the exact frame length match. RL
        /// sets a unit's pass count and marks passes ready, RT stores one pass time, and RN stores
        /// the unit clock. Numbers are little-endian 16-bit values. Returns 0 in every case.
        /// </summary>
        private static int Recv_Command_Analysis(byte[] paraByte, int paraRecvLen)
        {
            int iRetVal = 0;
            try
            {
                //==============================================
                //  RLコマンド受信処理
                //==============================================
                if (paraRecvLen >= 3)
                {
                    // The unit number in byte 3 selects the table entry; a reply for an unknown
                    // unit changes nothing.
                    if ((paraByte[1] == c_RL_COMMAND_R) && (paraByte[2] == c_RL_COMMAND_L) && (paraRecvLen == c_RL_COMMAND_SIZE))
                    {
                        for (int i = 0; i <= measu.GetUpperBound(0); i++)
                        {
                            if (measu[i].Unit_No == paraByte[3])
                            {
                                measu[i].Pass_Num = paraByte[5];
                                // Low byte first: bytes 0x2C, 0x01 give 0x012C = 300 passes.
                                measu[i].Pass_Num = (measu[i].Pass_Num << 8) | paraByte[4];

                                //バイナリ0xFFFFで本来の整数上では65536番通過と成ってしまう為の補正
                                if ((paraByte[4] == 0xFF) && (paraByte[5] == 0xFF))
                                {
                                    measu[i].Pass_Num = 0;
                                }

                                //スタート地点のとき、Passを作る
                                if (measu[i].Unit_Type == e_UNIT_TYPE.START)
                                {
                                    // Only the START unit's count creates entries, and it extends
                                    // every unit's lists to that length. Lists never shrink when a
                                    // smaller count arrives.
                                    int PassCount = measu[i].Pass_Num;
                                    for (int n = 0; n <= measu.GetUpperBound(0); n++)
                                    {
                                        int MesureStatusCount = measu[n].Mesure_Status.Count;
                                        // Entries are appended with UNMESURE status, zero times
                                        // and UNDISP so the four lists stay aligned.
                                        while (MesureStatusCount < PassCount)
                                        {
                                            measu[n].Mesure_Status.Add(e_MESURE_STATUS.UNMESURE);
                                            measu[n].lSec.Add(0);
                                            measu[n].lMSec.Add(0);
                                            measu[n].Disp_Status.Add(e_DISP_STATUS.UNDISP);
                                            MesureStatusCount++;
                                        }
                                    }
                                }

                                // Every pass below the count that is still UNMESURE is marked
                                // ready; none when a unit reports 0 or 0xFFFF. A GOAL count above
                                // the START count indexes past the lists after the passes they
                                // hold, and the surrounding catch swallows that.
                                if (measu[i].Pass_Num >= 0)
                                {

                                    //開始通過数以下のデータは計測可能にする
                                    for (int n = 0; n < measu[i].Pass_Num; n++)
                                    {
                                        if (measu[i].Mesure_Status[n] == e_MESURE_STATUS.UNMESURE)
                                        {
                                            measu[i].Mesure_Status[n] = e_MESURE_STATUS.READY_MESURE;
                                        }
                                    }
                                }
                                break;
                            }
                        }
                    }

                    //==============================================
                    //  RTコマンド受信処理
                    //==============================================
                    if ((paraByte[1] == c_RT_COMMAND_R) && (paraByte[2] == c_RT_COMMAND_T) && (paraRecvLen == c_RT_COMMAND_SIZE))
                    {
                        for (int i = 0; i <= measu.GetUpperBound(0); i++)
                        {
                            if (measu[i].Unit_No == paraByte[3])
                            {
                                // A pass number of 0xFFFF or a time of all 0xFF bytes is dropped
                                // without touching the table.
                                if ((paraByte[4] == 0xFF) && (paraByte[5] == 0xFF))
                                {
                                    break;
                                }
                                if ((paraByte[6] == 0xFF) && (paraByte[7] == 0xFF) && (paraByte[8] == 0xFF) && (paraByte[9] == 0xFF))
                                {
                                    break;
                                }
                                Int32 iBuf;
                                iBuf = paraByte[5];
                                iBuf = iBuf << 8 | paraByte[4];
                                // The reply's pass number goes through the same retire-skipping
                                // mapping that GetTime uses.
                                int iMeasureArrayPassNo = GetMeasureArrayIndex(paraByte[3], iBuf);

                                if ((measu[i].Mesure_Status.Count > iMeasureArrayPassNo) && (iMeasureArrayPassNo >= 0))
                                {
                                    // Only an entry waiting for its time is completed; a repeated
                                    // reply for a finished pass changes nothing.
                                    if (measu[i].Mesure_Status[iMeasureArrayPassNo] == e_MESURE_STATUS.READY_MESURE)
                                    {
                                        measu[i].Mesure_Status[iMeasureArrayPassNo] = e_MESURE_STATUS.MESURE_COMP;

                                        iBuf = paraByte[9];
                                        iBuf = iBuf << 8 | paraByte[8];
                                        // Seconds come from bytes 9 and 8 and milliseconds from
                                        // bytes 7 and 6, each high byte then low byte.
                                        measu[i].lSec[iMeasureArrayPassNo] = iBuf;
                                        iBuf = paraByte[7];
                                        iBuf = iBuf << 8 | paraByte[6];
                                        measu[i].lMSec[iMeasureArrayPassNo] = iBuf;

                                        //未表示状態に
                                        measu[i].Disp_Status[iMeasureArrayPassNo] = e_DISP_STATUS.UNDISP;
                                    }
                                }
                                break;
                            }
                        }

                    }
                    //==============================================
                    //  RNコマンド受信処理
                    //==============================================
                    else if ((paraByte[1] == c_RN_COMMAND_R) && (paraByte[2] == c_RN_COMMAND_N) && (paraRecvLen == c_RN_COMMAND_SIZE))
                    {
                        // An RN reply that arrives while no AN is outstanding is ignored.
                        if (__baseMeasureTimeFlag == e_BASETIME_RECV_STATUS.WAITRECV)
                        {
                            __baseMeasureTimeCompFlag = true;
                            __baseMeasureTimeFlag = e_BASETIME_RECV_STATUS.COMP;

                            Int32 iBuf;
                            // Unit seconds from bytes 6 and 5, then milliseconds from bytes 4 and
                            // 3, each high byte then low byte.
                            iBuf = paraByte[6];
                            iBuf = iBuf << 8 | paraByte[5];
                            baseMeasureTime.unit_lSec = iBuf;
                            iBuf = paraByte[4];
                            iBuf = iBuf << 8 | paraByte[3];
                            baseMeasureTime.unit_lMSec = iBuf;

                            DateTime NowTime = System.DateTime.Now;
                            baseMeasureTime.pc_time = NowTime;
                            
                            // The running window shows the unit clock, on its own thread.
                            Form1 frm1 = Application.OpenForms.OfType<Form1>().First();
                            // debug_display is queued with the two numbers as text; its result is
                            // not used.
                            frm1.BeginInvoke(new Func<string, string, int>(frm1.debug_display), baseMeasureTime.unit_lSec.ToString(), baseMeasureTime.unit_lMSec.ToString());
                        }
                    }
                }    
            }
            catch
            {}
            finally
            {}
            return iRetVal;
        }

        /// <summary>
        /// On each tick while the port is open and no reply is awaited, sends one request. The unit
        /// clock goes first, then for each unit in array order an AL pass count and AT requests for
        /// its ready passes. When a tick finds nothing to send, every stage is reset so the next
        /// tick starts the cycle again with AN.
        /// </summary>
        private static void MeasureProcess(Object myObject, EventArgs myEventArgs)
        {
            int iRetVal = 0;

            try
            {
                //送受信処理中でないこと、Portが現在接続済みであること
                //それぞれをConditionにし、送受信処理を行うように決めました。
                if (port.IsOpen && (__CommWait == false))
                {
                    // Tracks whether this tick sent anything; if it stays false the cycle is
                    // restarted below.
                    bool bCommandSend = false;
                    
                    //AN処理が0ならば
                    if (__baseMeasureTimeFlag == e_BASETIME_RECV_STATUS.UNRECV)
                    {
                        // WAITRECV is what lets Recv_Command_Analysis accept the RN reply.
                        __baseMeasureTimeFlag = e_BASETIME_RECV_STATUS.WAITRECV;
                        bCommandSend = true;

                        __CommWait = true;
                        iRetVal = AN_Command_Send(port);
                    }
                    else
                    {
                        //コマンド送信を行うスタート情報のUNIT_NOを探す
                        for (int i = 0; i <= measu.GetUpperBound(0); i++)
                        {
                            //AL処理
                            if (measu[i].Recv_Status == e_RECV_STATUS.UNRECV)
                            {
                                // Only the first unit still at UNRECV is asked; later units wait
                                // for later ticks.
                                measu[i].Recv_Status = e_RECV_STATUS.PASSNUM;
                                bCommandSend = true;
                                
                                __CommWait = true;
                                iRetVal = AL_Command_Send(port, measu[i].Unit_No);
                                break;
                            }//AT処理
                            else if ((measu[i].Recv_Status == e_RECV_STATUS.PASSNUM) || (measu[i].Recv_Status == e_RECV_STATUS.PASSNUM_COMP) ||
                              (measu[i].Recv_Status == e_RECV_STATUS.PASSTIME))
                            {
                                // A unit reporting 0 passes has nothing to request and goes
                                // straight to PASSTIME_COMP.
                                if (measu[i].Pass_Num > 0)
                                {
                                    // The pass number sent counts the non-retired entries before
                                    // the first ready one; for [MESURE_COMP, RETIRE, READY_MESURE]
                                    // it is 1. The reply's pass number is mapped back through
                                    // GetMeasureArrayIndex.
                                    int iMeasureArrayPassNo = 0;
                                    for (int ii = 0; ii < measu[i].Mesure_Status.Count; ii++)
                                    {
                                        if (measu[i].Mesure_Status[ii] == e_MESURE_STATUS.READY_MESURE)
                                        {
                                            bCommandSend = true;
                                            measu[i].Recv_Status = e_RECV_STATUS.PASSTIME;
                                            
                                            __CommWait = true;
                                            iRetVal = AT_Command_Send(port, measu[i].Unit_No, iMeasureArrayPassNo);
                                            break;
                                        }
                                        
                                        // A retired entry takes no pass number, so it is not
                                        // counted.
                                        if (measu[i].Mesure_Status[ii] != e_MESURE_STATUS.RETIRE)
                                        {
                                            iMeasureArrayPassNo++;
                                        }
                                    }

                                    if (bCommandSend == true)
                                    {
                                        break;
                                    }
                                }

                                // No ready pass is left, so the loop goes on to the next unit in
                                // this same tick.
                                measu[i].Recv_Status = e_RECV_STATUS.PASSTIME_COMP;
                            }
                            else if (measu[i].Recv_Status == e_RECV_STATUS.PASSTIME_COMP)
                            {
                                // A unit passes through PASSTIME_COMP for one extra tick before it
                                // reaches COMP.
                                measu[i].Recv_Status = e_RECV_STATUS.COMP;
                            }
                        }
                    }

                    //送信指示がなかった場合、受信状態を初期化する
                    if (bCommandSend == false)
                    {
                        // Sets the base-time flag to UNRECV too, so the next cycle requests the
                        // unit clock again before any pass data.
                        for (int i = 0; i <= measu.GetUpperBound(0); i++)
                        {
                            measu[i].Recv_Status = e_RECV_STATUS.UNRECV;
                            __baseMeasureTimeFlag = e_BASETIME_RECV_STATUS.UNRECV;
                        }
                    }
                    else
                    {
                        __CommWait = true;
                        // A send that failed gets no reply; the timeout clears the wait as for a
                        // lost one, and polling starts over.
                        if (iRetVal != 0)
                        {
                            tmrRecvTimeout.Start();
                        }
                    }
                }

                // Only TimeoutException is caught below; any other exception leaves the Tick
                // handler.
                DateTime NowTime = DateTime.Now;
                string strStr = NowTime.ToLongTimeString();
                Console.WriteLine(strStr);
            }
            catch (TimeoutException)
            {}
        }

        /*RecvTimeOut
         * 応答要求に対しACKが返ってこない場合はここにくる
         * 繰り返し送信は行わない*/
        private static void RecvTimeOut(Object myObject, EventArgs myEventArgs)
        {
            try
            {
                // Stops itself first, so each send gets at most one timeout.
                tmrRecvTimeout.Stop();

                for (int i = 0; i <= measu.GetUpperBound(0); i++)
                {
                    // Every unit's stage is reset, but the base-time flag is left as it is; after
                    // a lost RN reply it stays WAITRECV and the next polls go on to AL.
                    measu[i].Recv_Status = e_RECV_STATUS.UNRECV;
                }

                //送受信終了
                __CommWait = false;
            }
            catch (TimeoutException)
            {}
        }

        /*∩==================┐
         *   コマンド送信部
          ==================┘*/

        /*AL_Command_Send
         *指定ユニットの通過回数を読み出すときに用いる
         *戻り値 正常終了…0 異常終了…1*/
        private static int AL_Command_Send(SerialPort port, int paraUnitNo)
        {
            // The request frame is: length byte 4, two command bytes, and the unit number cut to
            // one byte. Returns 1 if any port call throws.
            int iRetVal = 0;
            try
            {
                //受信バッファにデータが残っている場合には読み捨てる
                if (port != null)
                {
                    if (port.IsOpen == true)
                    {
                        // Leftover bytes are dropped before sending so the next read starts at
                        // this reply's length byte.
                        if (port.BytesToRead > 0)
                        {
                            byte[] recvData;

                            recvData = new byte[port.BytesToRead];
                            port.Read(recvData, 0, port.BytesToRead);

                        }

                        //送信データ加工

                        byte[] aryWrite = new byte[] { 
                        0x04/*MAXSIZE(先頭1バイト目)*/
                        , c_AL_COMMAND_A/*コマンド名(先頭2バイト目)*/
                        , c_AL_COMMAND_L/*コマンド名(先頭3バイト目)*/
                        ,(byte)paraUnitNo/*ユニット番号(先頭4バイト目)*/
                        };

                        // The length prefix counts itself: four bytes in all.
                        port.Write(aryWrite, 0, aryWrite.Length);
                        // DataReceived is raised once the whole 6-byte RL reply is buffered.
                        port.ReceivedBytesThreshold = c_RL_COMMAND_SIZE;

                        // Starts the 5 s wait for the reply; the reply handler stops it.
                        tmrRecvTimeout.Start();
                    }
                }
            }
            catch
            {
                iRetVal = 1;
            }
            finally
            {}
            return iRetVal;
        }

        /*AT_Command_Send
         *指定ユニットの計測時刻を読み出すときに用いる
         *戻り値 正常終了…0 異常終了…1*/
        private static int AT_Command_Send(SerialPort port, int paraUnitNo, int paraPassNo)
        {
            // The request frame is: length byte 6, two command bytes, unit number, and the pass
            // number low byte then high byte. Returns 1 if any port call throws.
            int iRetVal = 0;
            try
            {

                //受信バッファにデータが残っている場合には読み捨てる
                if (port != null)
                {
                    if (port.IsOpen == true)
                    {
                        if (port.BytesToRead > 0)
                        {
                            byte[] recvData;

                            recvData = new byte[port.BytesToRead];
                            port.Read(recvData, 0, port.BytesToRead);

                        }

                        //送信データ加工
                        byte[] aryWrite = new byte[] { 
                        0x06/*MAXSIZE(先頭1バイト目)*/
                        , c_AT_COMMAND_A/*コマンド名(先頭2バイト目)*/
                        , c_AT_COMMAND_T/*コマンド名(先頭3バイト目)*/
                        ,(byte)paraUnitNo/*ユニット番号(先頭4バイト目)*/
                        ,(byte)(paraPassNo & 0xFF)/*通過回数(先頭5バイト目)*/
                        ,(byte)((paraPassNo >> 8) & 0xFF)/*通過回数(先頭6バイト目)*/
                        };

                        // Pass numbers above 65535 lose their upper bits in the two bytes sent.
                        port.Write(aryWrite, 0, aryWrite.Length);
                        // Waits for the full 10-byte RT reply before DataReceived is raised.
                        port.ReceivedBytesThreshold = c_RT_COMMAND_SIZE;

                        tmrRecvTimeout.Start();
                    }
                }
            }
            catch
            {
                iRetVal = 1;
            }
            finally
            {}
            return iRetVal;
        }

        /*AN_Command_Send
         *基準時刻を読み出すときに用いる
         *戻り値 正常終了…0 異常終了…1*/
        private static int AN_Command_Send(SerialPort port)
        {
            // The request frame is: length byte 3 and the two command bytes, with no unit number.
            // Returns 1 if any port call throws.
            int iRetVal = 0;
            try
            {

                //受信バッファにデータが残っている場合には読み捨てる
                if (port != null)
                {
                    if (port.IsOpen == true)
                    {
                        if (port.BytesToRead > 0)
                        {
                            byte[] recvData;

                            recvData = new byte[port.BytesToRead];
                            port.Read(recvData, 0, port.BytesToRead);

                        }

                        //送信データ加工
                        byte[] aryWrite = new byte[] { 
                        0x03/*MAXSIZE(先頭1バイト目)*/
                        , c_AN_COMMAND_A/*コマンド名(先頭2バイト目)*/
                        , c_AN_COMMAND_N/*コマンド名(先頭3バイト目)*/
                        };

                        port.Write(aryWrite, 0, aryWrite.Length);
                        // Waits for the full 7-byte RN reply before DataReceived is raised.
                        port.ReceivedBytesThreshold = c_RN_COMMAND_SIZE;

                        tmrRecvTimeout.Start();
                    }
                }
            }
            catch
            {
                iRetVal = 1;
            }
            finally
            {}
            return iRetVal;
        }

    }
}
