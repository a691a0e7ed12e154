/*
 * Standalone SDO progress event source: FireSdoProgress_Src raises OnSdoProgress_Src with its four
 * arguments, and EthercatMaster subscribes in its constructor to relay them.
 */
using System;

delegate void SdoProgressHandler_Src( UInt32 TotalBytes,
                                  UInt32 BytesRemaining,
                                  bool FirstSeg,
                                  bool LastSeg);

class ReportSdo_Src
{
  // Declare the event.
    public event SdoProgressHandler_Src OnSdoProgress_Src;

    protected void raise_OnSdoProgress_Src(UInt32 TotalBytes, UInt32 BytesRemaining, bool FirstSeg, bool LastSeg)
    {
      // The local copy avoids calling null if the last subscriber detaches after the check.
      SdoProgressHandler_Src handler = OnSdoProgress_Src;
      if (handler != null)
      {
        handler(TotalBytes, BytesRemaining, FirstSeg, LastSeg);
      }
    }

    public void FireSdoProgress_Src( UInt32 TotalBytes,
                                 UInt32 BytesRemaining,
                                 bool FirstSeg,
                                 bool LastSeg)
    {
      raise_OnSdoProgress_Src(TotalBytes, BytesRemaining, FirstSeg, LastSeg);
    }  
}
