/*
 * Tracks an EtherCAT master's interface lifecycle through a three-state status and relays SDO
 * transfer progress to subscribers. GetInterfacesName must succeed first, moving the status from
 * UNTESTED to CLOSED. Only then can OpenInterface reach OPENED, and CloseInterface returns it to
 * CLOSED. Progress raised by the private ReportSdo_Src instance passes through FireSdoProgress,
 * which forwards it to OnSdoProgress only while ReportSdoProgress is set to true.
 */
using System;
using System.Collections.Generic;

namespace EthercatCom
{
    /// <summary>
    /// Declaration order matters: OpenInterface compares with &gt;= OPENED, so the values rank
    /// UNTESTED &lt; CLOSED &lt; OPENED.
    /// </summary>
    public enum Ec_DeviceStatus
    {
        UNTESTED = 0,
        CLOSED = 1,
        OPENED = 2
    }

    public partial class EthercatMaster
    {
        //Delay after sending the Read/Write commmands
        //in ms
        private UInt16 DelayAfterAPRD_ms;
        private UInt16 DelayAfterAPWR_ms;

        /// <summary>
        /// Starts UNTESTED and becomes CLOSED only after a fully successful GetInterfacesName;
        /// OpenInterface and CloseInterface then move it between CLOSED and OPENED.
        /// </summary>
        private Ec_DeviceStatus mDeviceStatus;

        /// <summary>
        /// One byte per slave slot, 256 in all; each successful OpenInterface clears every entry to
        /// 0.
        /// </summary>
        private byte[] mSlaveConnected;
        private ReportSdo_Src mReportSdo;
        /// <summary>
        /// Defaults to false, so no progress reaches OnSdoProgress until ReportSdoProgress is set.
        /// </summary>
        private bool mReportSdoProgress;

        private string mCurDllDir;
        private string mCurRegistryDir;

        /// <summary>
        /// Subscribed to mReportSdo in the constructor; it drops events while reporting is off, so
        /// subscribers can stay attached.
        /// </summary>
        private void FireSdoProgress(UInt32 TotalBytes,
                                     UInt32 BytesRemaining,
                                     bool FirstSeg,
                                     bool LastSeg)

        {
            if (mReportSdoProgress)
            {
                raise_OnSdoProgress(TotalBytes,
                                      BytesRemaining,
                                      FirstSeg,
                                      LastSeg);
            }
        }


        public EthercatMaster()
        {
            mDeviceStatus = Ec_DeviceStatus.UNTESTED;
            DelayAfterAPRD_ms = 0;
            DelayAfterAPWR_ms = 0;
            
            mCurDllDir = "";
            mCurRegistryDir = "";

            mSlaveConnected = new byte[256];

            mReportSdo = new ReportSdo_Src();
            mReportSdo.OnSdoProgress_Src += new SdoProgressHandler_Src(FireSdoProgress);
        }

        public Ec_DeviceStatus GetDeviceStatus
        {
            get { return mDeviceStatus;}
        }

        public bool ReportSdoProgress
        {
            set { mReportSdoProgress = value; }
        }
        /// <summary>
        /// Must succeed before OpenInterface. It returns the count from GetNICNames on success. It
        /// returns -2 if GetNICNames throws, -5 or -6 if GetDllDir or GetRegistryDir returns below
        /// 1, -3 if GetSlaveCfg returns below 1, and -4 if GetSlaveCfg throws.
        /// </summary>
        public int GetInterfacesName(ref List<string> ListStr)
        {
            int cnt;

            try
            {
                cnt = GetNICNames(ref ListStr);
            }
            catch (System.Exception)
            {
                mDeviceStatus = Ec_DeviceStatus.UNTESTED;
                return -2;
            }

            if (cnt >= 0 ) 
            { 
                if(GetDllDir() < 1)
                { 
                    mDeviceStatus = Ec_DeviceStatus.UNTESTED;
                    return -5; 
                }
                // Unlike the other failure paths, this one leaves mDeviceStatus as it was.
                if(GetRegistryDir() < 1)
                {
                    return -6; 
                }

                try 
                {
                    if(GetSlaveCfg() < 1)
                    {
                        mDeviceStatus = Ec_DeviceStatus.UNTESTED;
                        return -3;
                    }
                    // Reached only when every setup step passed; this is what unlocks
                    // OpenInterface.
                    mDeviceStatus = Ec_DeviceStatus.CLOSED;
                }
                catch (System.Exception)
                {
                    mDeviceStatus = Ec_DeviceStatus.UNTESTED;
                    return -4;
                }
            }
            else 
            {
                // A negative count from GetNICNames is returned unchanged.
                mDeviceStatus = Ec_DeviceStatus.UNTESTED;
            }
            return cnt;
        }

        /// <summary>
        /// Returns -10 while UNTESTED and -15 if closing an open interface fails. If OpenNIC fails,
        /// it returns OpenNIC's negative code with the status set to CLOSED. Options is not read
        /// here.
        /// </summary>
        public int OpenInterface(byte InterfaceNb, string Options)
        {
            UInt32 i; int ret;

            if (mDeviceStatus == Ec_DeviceStatus.UNTESTED)
                return -10;

            // Reopening first closes the current NIC.
            if (mDeviceStatus >= Ec_DeviceStatus.OPENED)
                if (CloseInterface() < 0)
                   return -15;

            ret = OpenNIC(InterfaceNb);
            if (ret < 0)
            {
                mDeviceStatus = Ec_DeviceStatus.CLOSED;
                return ret;
            }
            mDeviceStatus = Ec_DeviceStatus.OPENED;
            

            //reset slave check flag
            for (i=0; i < mSlaveConnected.Length; i++)
            {
                mSlaveConnected[i] = 0;
            }

            ec_setupnic();                 
            return ret;   
        }

        /// <summary>
        /// Returns -10 while UNTESTED; otherwise it sets CLOSED whatever CloseNIC returns and
        /// passes that result back.
        /// </summary>
        public int CloseInterface()
        {
            int res;

            if (mDeviceStatus == Ec_DeviceStatus.UNTESTED)
                return -10;          

            res = CloseNIC();

            mDeviceStatus = Ec_DeviceStatus.CLOSED;
            return res;
        }

        public void EcCmdsDelay(UInt16 AfterAPRD_ms, UInt16 AfterAPWR_ms)
        {
            DelayAfterAPRD_ms = AfterAPRD_ms;
            DelayAfterAPWR_ms = AfterAPWR_ms;
        }
        #region ____Events_and_Delegates for SDO Progress___

        public delegate void SdoProgressHandler(UInt32 TotalBytes,
                                                UInt32 BytesRemaining,
                                                bool FirstSeg,
                                                bool LastSeg);

       // Declare the event.
        public event SdoProgressHandler OnSdoProgress;

        protected void raise_OnSdoProgress(UInt32 TotalBytes, UInt32 BytesRemaining, bool FirstSeg, bool LastSeg)
        {
            // The local copy keeps the null check and the call on the same delegate even if a
            // subscriber detaches in between.
            SdoProgressHandler handler = OnSdoProgress;
            if (handler != null)
            {
                handler(TotalBytes, BytesRemaining, FirstSeg, LastSeg);
            }
        }  
        #endregion    

    }
}
