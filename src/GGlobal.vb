Option Explicit On
Option Strict On
Imports GBasic
Imports GTransmission.GTransmissionMsg

Module GGlobal

  Public InitOK As Boolean
  Public InitWCCOK As Boolean
  Public MMessage As GMMessage
  Public Config As GConfig
  Public MDB As GMDB

  Public MTransmission As GMTransmission
  Public MCopyGD As GMCopyGD
  Public MAccountingPE As GMAccountSQLPE
  Public MAccountingPI As GMAccountSQLPI
  Public MInvoicingPE As GMInvoiceSQLPE
  Public MInvoicingPI As GMInvoiceSQLPI

  Public GTI As GGTransmission

  Public bFTPPassiveMode As Boolean


  '
  ' using wildcard spec. >GUnzip.GEC.UE_xxx<
  '
  Public Const UE_OK As Short = 0 ' 0x00 success
  Public Const UE_EOF As Short = 2 ' 0x02 premature eof on archive file
  Public Const UE_STRUCT As Short = 3 ' 0x03 bad structure (invalid archive)
  Public Const UE_MEM1 As Short = 4 ' 0x04 failed to malloc needed memory (unzip or comment)
  Public Const UE_MEM2 As Short = 5 ' 0x05 error in zi structure (overlays)
  Public Const UE_NOFILE As Short = 9 ' 0x09 no file found
  Public Const UE_BORED As Short = 11 ' 0x0b test if a valid archive
  Public Const UE_INDEX As Short = 25 ' 0x19 missing end_central header
  Public Const UE_OUTPUT As Short = 28 ' 0x1c failure to write full output
  Public Const UE_OPEN As Short = 29 ' 0x1d failure to create/open output file
  Public Const UE_BADCRC As Short = 39 ' 0x27 file had bad CRC
  Public Const UE_ENCRYPT As Short = 41 ' 0x29 cannot extract an encrypted file
  Public Const UE_UNKNOWN As Short = 42 ' 0x2a unsupported version for extraction
  Public Const UE_NOVOL As Short = 46 ' 0x2e no suitable volume found
  Public Const UE_CMDERR As Short = 47 ' 0x2f bad command line
  Public Const UE_CANCEL As Short = 48 ' 0x30 user interrupt, zip processing has been cancelled
  Public Const UE_SKIP As Short = 49 ' 0x31 user interrupt, the current file has been skipped
  Public Const UE_DISKFULL As Short = 50 ' 0x32 The disk is full

  '
  ' using wildcard spec. >GZip.GEC.ZE_xxx<
  '
  Public Const ZE_MISS As Short = -1 ' -1 used by procname(), zipbeep()
  ''' <summary>
  ''' ZE and UE codes reuse the same numbers with different meanings, so read a code only against
  ''' the zip or unzip call that returned it.
  ''' </summary>
  Public Const ZE_OK As Short = 0 ' 0x00 success
  Public Const ZE_EOF As Short = 2 ' 0x02 unexpected end of zip file
  Public Const ZE_FORM As Short = 3 ' 0x03 zip file structure error
  Public Const ZE_MEM As Short = 4 ' 0x04 out of memory
  Public Const ZE_LOGIC As Short = 5 ' 0x05 internal error
  Public Const ZE_BIG As Short = 6 ' 0x06 entry too large to split
  Public Const ZE_NOTE As Short = 7 ' 0x07 invalid comment format
  Public Const ZE_TEST As Short = 8 ' 0x08 zip test (-T) failed or out of memory
  Public Const ZE_ABORT As Short = 9 ' 0x09 user interrupt
  Public Const ZE_TEMP As Short = 10 ' 0x0a error using a temp file
  Public Const ZE_READ As Short = 11 ' 0x0b read or seek error
  Public Const ZE_NONE As Short = 12 ' 0x0c nothing to do
  Public Const ZE_NAME As Short = 13 ' 0x0d missing or empty zip file
  Public Const ZE_WRITE As Short = 14 ' 0x0e error writing to a file
  Public Const ZE_CREAT As Short = 15 ' 0x0f couldn't open to write
  Public Const ZE_PARMS As Short = 16 ' 0x10 bad command line
  Public Const ZE_INCOMPLETE As Short = 17 ' 0x11 no error, zip file is incomplete
  Public Const ZE_OPEN As Short = 18 ' 0x12 could not open a specified file to read
  Public Const ZE_MEDIA As Short = 19 ' 0x13 media needs to be inserted!
  Public Const ZE_MVPARMS As Short = 20 ' 0x14 missing or bad parameters to ZD_MoveFile
  Public Const ZE_MVUSAGE As Short = 21 ' 0x15 bad arguments to -TO or -FRom

#If TRACE_ON Then
    ''' <summary>
    ''' Both TraceMsg overloads exist only when TRACE_ON is defined, so every call must sit under
    ''' the same condition or the build fails.
    ''' </summary>
    Public Sub TraceMsg(ByVal level As GBasicCS.TraceLevel, ByVal msg As String)
        ' The trace object is fetched once, on the first call, and reused on every later call,
        ' since a Static local keeps its value across calls.
        Static tr As GBasicCS.GTrace = GBasicCS.GTrace.GetTrace(GBasicCS.TraceSourceEnum.GTransmission, True)
        tr.Print(level, msg)
    End Sub

    Public Sub TraceMsg(ByVal level As GBasicCS.TraceLevel, ByVal fmt As String, ByVal ParamArray args() As Object)
        Dim msg As String
        Try
            msg = String.Format(fmt, args)
        Catch ex As Exception
            ' A bad format string, such as a placeholder index with no matching argument, is
            ' traced with the exception message instead of throwing, so tracing never breaks the
            ' caller.
            msg = "Format Error in <" + fmt + "> " + ex.Message
        End Try
        ' This call binds to the two-argument overload, which VB prefers over the ParamArray form,
        ' so it does not recurse.
        TraceMsg(level, msg)
    End Sub
#End If

End Module
