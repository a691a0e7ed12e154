using System;

/// <summary>
/// Progress callback for a segmented parameter transfer; FirstSeg and LastSeg mark the ends of one
/// transfer.
/// </summary>
delegate void SdoProgressHandler_Src( UInt32 TotalBytes,
                                  UInt32 BytesRemaining,
                                  bool FirstSeg,
                                  bool LastSeg);

class ReportSdo_Src
{
  // Declare the event.
    public event SdoProgressHandler_Src OnSdoProgress_Src;

    protected void raise_OnSdoProgress_Src(UInt32 value0, UInt32 value1, bool value2, bool value3)
    {
      // The event is copied to a local first so an unsubscribe between the null check and the call
      // cannot leave a null handler to invoke.
      SdoProgressHandler_Src handler = OnSdoProgress_Src;
      if (handler != null)
      {
        handler(value0, value1, value2, value3);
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
