' Downloads a text resource from a URL on a worker thread and saves it in the application's
' startup folder when its length exceeds a minimum, recording when attempts and successes happened
' and when to try next. Execute starts GetWebInfo on a new thread and pumps the UI message loop
' while the worker reports Running. When AddFname is set, both the URL and the saved file name end
' in a yyyyMMdd prefix taken from _PrefixDate, which BuildFname and GetWebInfo move forward a day
' at a time. Callers read the outcome through LastSuccess, SuccessFName, ErrorMsg, NextTry and the
' Change flag.
Imports System.Threading

Public Class EDCClass

    ''' <summary>
    ''' Stays True until the first GetWebInfo run has finished.
    ''' </summary>
    Private _NotTried As Boolean
    Private _LastAttempt As Date
    Private _LastSuccess As Date
    Private _NextTry As Date
    Private _WebRef As String
    Private _WebRefUsed As String
    Private _UpdMin As Integer
    Private _OnceDaily As Boolean
    Private _AddFname As Boolean
    Private _Running As Boolean
    Private _MinSize As Integer
    Private _FileName As String
    Private _TextFileName As String
    ''' <summary>
    ''' Set to True by the constructor and after every attempt. Nothing in this class clears it.
    ''' </summary>
    Private _Change As Boolean
    Private _ErrorMsg As String
    ''' <summary>
    ''' Source of the date prefix. BuildFname never lets it fall behind today, and a success or an
    ''' existing file for today can move it one day ahead.
    ''' </summary>
    Private _PrefixDate As Date
    Private _SuccessFname As String

    Sub New(ByVal WebRef As String, ByVal UpdMin As Integer, ByVal OnceDaily As Boolean, ByVal AddFname As Boolean, ByVal FileName As String, ByVal TextFileName As String, ByVal MinSize As Integer, ByVal NextTryDT As Date)
        _NotTried = True
        _NextTry = NextTryDT
        _WebRef = WebRef
        _WebRefUsed = WebRef
        _UpdMin = UpdMin
        _OnceDaily = OnceDaily
        _AddFname = AddFname
        _FileName = FileName
        _MinSize = MinSize
        _Running = False
        _Change = True
        _TextFileName = TextFileName
        _ErrorMsg = ""
        _PrefixDate = Date.Now.Date
        _SuccessFname = ""

    End Sub

    Public Property WebRef() As String
        Get
            Return _WebRef
        End Get
        Set(ByVal value As String)
            _WebRef = value
        End Set
    End Property

    Public ReadOnly Property WebRefUsed() As String
        Get
            Return _WebRefUsed
        End Get
    End Property

    Public ReadOnly Property SuccessFName() As String
        Get
            Return _SuccessFname
        End Get
    End Property

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    Public ReadOnly Property NotTried() As Boolean
        Get
            Return _NotTried
        End Get
    End Property
    Public ReadOnly Property LastAttempt() As Date
        Get
            Return _LastAttempt
        End Get
    End Property
    Public ReadOnly Property LastSuccess() As Date
        Get
            Return _LastSuccess
        End Get
    End Property
    Public ReadOnly Property NextTry() As Date
        Get
            Return _NextTry
        End Get
    End Property

    Public Property TextFileName() As String
        Get
            Return _TextFileName
        End Get
        Set(ByVal value As String)
            _TextFileName = value
        End Set
    End Property
    Public Property OnceDaily() As Boolean
        Get
            Return _OnceDaily
        End Get
        Set(ByVal value As Boolean)
            _OnceDaily = value
        End Set
    End Property
    Public Property UpdMin() As Integer
        Get
            Return _UpdMin
        End Get
        Set(ByVal value As Integer)
            _UpdMin = value
        End Set
    End Property
    Public Property AddFname() As Boolean
        Get
            Return _AddFname
        End Get
        Set(ByVal value As Boolean)
            _AddFname = value
        End Set
    End Property
    Public Property Running() As Boolean
        Get
            Return _Running
        End Get
        Set(ByVal value As Boolean)
            _Running = value
        End Set
    End Property
    Public Property MinSize() As Integer
        Get
            Return _MinSize
        End Get
        Set(ByVal value As Integer)
            _MinSize = value
        End Set
    End Property
    Public Property Change() As Boolean
        Get
            Return _Change
        End Get
        Set(ByVal value As Boolean)
            _Change = value
        End Set
    End Property
    Public ReadOnly Property ErrorMsg() As String
        Get
            Return _ErrorMsg
        End Get
    End Property

    ''' <summary>
    ''' _Running stops a second worker from starting while one is active. GetWebInfo clears it when
    ''' it finishes.
    ''' </summary>
    Public Sub Execute()
        Dim newthread As Thread

        If Not _Running Then 'if a thread is not already running
            _Running = True
            'set a thread running into GetWebInfo
            newthread = New Thread(AddressOf GetWebInfo)
            newthread.Start()
            ' First waits for the thread to leave its unstarted state. Stopped is accepted too, so
            ' a worker that ends before the first check does not leave this loop spinning.
            Do Until newthread.ThreadState = Threading.ThreadState.Running OrElse newthread.ThreadState = Threading.ThreadState.Stopped
                Application.DoEvents()
            Loop
            Do While newthread.ThreadState = System.Threading.ThreadState.Running
                Application.DoEvents()
            Loop
        End If

    End Sub
    ''' <summary>
    ''' Works on local copies of _WebRef and _FileName, so the base properties are not altered. The
    ''' date-named URL is exposed only through WebRefUsed.
    ''' </summary>
    Private Sub GetWebInfo()
        Dim WebRefTemp As String
        Dim FnameTemp As String
        Dim FolderTemp As String
        Dim WebInfo As String
        Dim UsedSomethingThisInterval As Boolean
        Dim EInfoW As Exception
        Dim EInfoF As Exception

        _LastAttempt = Date.Now
        _ErrorMsg = ""
        WebRefTemp = _WebRef
        FnameTemp = _FileName
        FolderTemp = Application.StartupPath
        ' Builds base URL, then "/", then the date-named file. Month 3 and day 5 are padded to
        ' "03" and "05", so the prefix is always eight digits.
        If _AddFname Then
            If Right(WebRefTemp, 1) <> "/" Then
                WebRefTemp = WebRefTemp & "/"
            End If
            FnameTemp = BuildFname()

            ' If today's file already exists locally, the name moves straight on to tomorrow's
            ' file instead of fetching today's again.
            If Date.Now.Date = _PrefixDate Then
                If (System.IO.File.Exists(FolderTemp & "/" & FnameTemp)) Then
                    _PrefixDate = Date.Now.AddDays(1).Date
                    FnameTemp = BuildFname()
                End If
            End If

            WebRefTemp = WebRefTemp & FnameTemp
            _WebRefUsed = WebRefTemp
        End If

        UsedSomethingThisInterval = False
        WebInfo = ""
        Try
            Dim WC As New System.Net.WebClient
            ' On failure WebInfo stays empty, so nothing is saved and ErrorMsg keeps the cause.
            WebInfo = WC.DownloadString(WebRefTemp)
        Catch EInfoW
            _ErrorMsg = EInfoW.ToString
        End Try
        'Test if this is a valid download, if "Minimum Length" is passed.
        If WebInfo.Length > _MinSize Then
            Try
                ' Overwrites any existing file of the same name in the startup folder.
                System.IO.File.WriteAllText(FolderTemp & "\" & FnameTemp, WebInfo)
                UsedSomethingThisInterval = True

                ' In VB string comparison Nothing counts as empty, so this runs only for a
                ' non-empty name. The file records the time of the save.
                If _TextFileName > "" Then
                    Try
                        System.IO.File.WriteAllText(FolderTemp & "\" & _TextFileName, Date.Now.ToString)
                        UsedSomethingThisInterval = True

                    Catch EInfoF
                        ' The main file is already saved, so the attempt still counts as a success
                        ' even though ErrorMsg is set.
                        _ErrorMsg = EInfoF.ToString
                    End Try
                End If

            Catch EInfoF
                _ErrorMsg = EInfoF.ToString
            End Try
        ElseIf _ErrorMsg = "" Then
            ' Set only when no exception text is present, so a download error is not replaced by
            ' the size message.
            _ErrorMsg = "Download size (" & WebInfo.Length.ToString & ") below minimum size."
        End If

        ' Default schedule, which a success below may override.
        _NextTry = Date.Now.AddMinutes(_UpdMin)
        If UsedSomethingThisInterval Then
            _LastSuccess = Date.Now
            _SuccessFname = FnameTemp
            If _OnceDaily Then
                ' Next try falls one minute after the coming midnight.
                _NextTry = Date.Now.AddDays(1).Date.AddMinutes(1.0)
            End If
            If _AddFname Then
                ' After a success the prefix moves one day ahead, unless it is already tomorrow.
                ' The retry then comes one minute later, which overrides OnceDaily, so the next
                ' day's file is requested next. If the prefix is already tomorrow, NextTry keeps
                ' its earlier value.
                If _PrefixDate < Date.Now.AddDays(1).Date Then
                    _PrefixDate = _PrefixDate.AddDays(1).Date
                    _NextTry = Date.Now.AddMinutes(1.0)
                End If

            End If
        End If
        ' Set on failure as well as success.
        _Change = True
        _Running = False
        _NotTried = False
    End Sub

    ''' <summary>
    ''' Also writes _PrefixDate: a past date is pulled up to today before the name is built. An
    ''' empty FileName adds the suffix "-da.csv". Any other FileName is appended straight after the
    ''' digits with no separator.
    ''' </summary>
    Private Function BuildFname() As String
        Dim Y As String
        Dim M As String
        Dim D As String

        If _PrefixDate < Date.Now.Date Then
            _PrefixDate = Date.Now.Date
        End If
        Y = _PrefixDate.Year.ToString
        M = _PrefixDate.Month.ToString("00")
        D = _PrefixDate.Day.ToString("00")
        BuildFname = Y & M & D

        If _FileName = "" Then
            BuildFname = BuildFname & "-da.csv"
        Else
            BuildFname = BuildFname & _FileName
        End If

    End Function
End Class
