Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
''' <summary>
''' Holds the settings read from a local comma-separated record and the fields filled in from the
''' downloaded update record, which the properties at the end expose.
''' </summary>
Public Class UpdateMain
#Region "証明書の確認"
    'イベントハンドラの作成
    Private olds As RemoteCertificateValidationCallback
    ''' <summary>
    ''' Accepts the server certificate only when the platform reported no SSL policy errors,
    ''' whatever errors the previously installed callback would have allowed.
    ''' </summary>
    Public Shared Function OnRemoteCertificateValidationCallback( _
        ByVal sender As Object, ByVal certificate As X509Certificate, _
        ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        '証明書に問題がない場合のみ続行する
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' The callback slot is process-wide, so the old value is kept in olds and every call here must
    ''' be paired with disconnectinternet, or other requests in the process keep using this check.
    ''' </summary>
    Private Sub connectinternet()
        '元のコールバックを保存
        olds = ServicePointManager.ServerCertificateValidationCallback
        'イベントハンドラを追加
        ServicePointManager.ServerCertificateValidationCallback = AddressOf OnRemoteCertificateValidationCallback
    End Sub
    Private Sub disconnectinternet()
        '追加したイベントハンドラを削除
        ServicePointManager.ServerCertificateValidationCallback = olds
    End Sub
#End Region

    Friend updatepath As String = ""
    Friend m_ver As String = ""
    Friend m_newver As String = ""
    Friend m_softname As String = ""
    Friend Checkd As Boolean = True
    Friend updateexec As String = ""
    Friend updatearg As String = ""
    Friend execpath As String = ""
    Friend execarg As String = ""
    Friend m_gaiyo As String = ""
    Friend m_uac As Boolean = True
    Friend m_uacexec As Boolean = True
    Friend OnlyShowVer As Boolean = True
    Private m_Loaded As Boolean = False
    Friend AllowReInstall As Boolean = False
    Friend NoShowNUDialog As Boolean = False
    Friend m_upmsg As String = ""
    Friend m_upiwe As String = ""
    Friend dwhash As String = ""
    Friend dwext As String = ""
    Friend comfig_only As Boolean = False
    ''' <summary>
    ''' Reads the whole file, trims it and splits on bare commas; there is no quoting, so no field
    ''' can contain a comma.
    ''' </summary>
    Public Sub LoadData(ByVal file As String)
        LoadData(My.Computer.FileSystem.ReadAllText(file).Trim.Split(","c))
    End Sub
    ''' <summary>
    ''' Index 1 is the software name, 2 the current version and 3 the update URL; index 0 is never
    ''' read. With fewer than 4 fields, Loaded stays False and no field changes.
    ''' </summary>
    Public Sub LoadData(ByVal datastr() As String)
        m_Loaded = False
        If datastr.Length < 4 Then Exit Sub

        ' CType from String accepts "True"/"False" or numeric text; anything else throws
        ' InvalidCastException, which is swallowed, so "yes" leaves Checkd at its previous value.
        If datastr.Length >= 5 Then
            Try
                Checkd = CType(datastr(4), Boolean)
            Catch ex As InvalidCastException

            End Try
        End If
        If datastr.Length >= 6 Then updateexec = datastr(5)
        If datastr.Length >= 7 Then updatearg = datastr(6)
        ' Both flags share one Try, so a bad value at index 7 also skips index 8.
        If datastr.Length >= 9 Then
            Try
                AllowReInstall = CType(datastr(7), Boolean)
                NoShowNUDialog = CType(datastr(8), Boolean)
            Catch ex As InvalidCastException

            End Try
        End If
        If datastr.Length >= 10 Then
            Try
                OnlyShowVer = CType(datastr(9), Boolean)
            Catch ex As InvalidCastException

            End Try
        End If
        If datastr.Length >= 11 Then
            Try
                comfig_only = CType(datastr(10), Boolean)
            Catch ex As InvalidCastException

            End Try
        End If
        m_softname = datastr(1)
        updatepath = datastr(3)
        m_ver = datastr(2)
        m_Loaded = True
    End Sub

    ''' <summary>
    ''' Starts the file of the loaded assembly named OnLineUpdater2, passing --no-comfig and the
    ''' quoted path; if no such assembly is loaded, nothing runs.
    ''' </summary>
    Public Sub RunOnLineUpdater(ByVal file As String)
        For Each a As System.Reflection.Assembly In My.Application.Info.LoadedAssemblies
            If a.GetName.Name = "OnLineUpdater2" Then
                System.Diagnostics.Process.Start(a.Location, "--no-comfig """ & file & """")
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns "INETERR" on network failure, "DATAERR" on a bad URL or record, "Found" on a
    ''' redirect, "NOUPDATE" when versions match, and an empty string when an update is available.
    ''' </summary>
    Public Function CheckUpdate() As String
        Dim webc As New WebClient()
        Dim bdata As String
        Try
            connectinternet()
            bdata = webc.DownloadString(updatepath)
        Catch ex As WebException
            Return "INETERR"
        Catch ex As ArgumentException
            Return "DATAERR"
        Finally
            ' Runs even on the early returns above, so the previous callback is always restored.
            disconnectinternet()
        End Try
        ' Record layout: 0 new version, 1 download path, 2 exec path, 3 exec args, 4 UAC flag, 5
        ' summary, 6 extension, 7 and 8 messages, 9 hash, 10 exec UAC flag, 11 redirect URL.
        Dim SData() As String = bdata.Trim.Split(","c)
        If SData.Length < 7 Then Return "DATAERR"

        ' A non-empty index 11 makes updatepath the new location and returns "Found" before any
        ' other field is read, so the caller can call CheckUpdate again; an empty one is later
        ' overwritten by index 1.
        If SData.Length >= 12 Then
            updatepath = SData(11).Replace(vbCrLf, "")
            If SData(11) <> "" Then Return "Found"
        End If

        Dim uf As String = ""

        ' Exact text comparison, so "1.0" against "1.00" counts as an update; the fields below are
        ' assigned even on "NOUPDATE".
        If SData(0) = m_ver Then
            uf = "NOUPDATE"
        End If
        m_newver = SData(0)
        updatepath = SData(1)
        execpath = SData(2)
        execarg = SData(3)
        ' A bad UAC flag returns "DATAERR" after the earlier fields were already overwritten.
        Try
            m_uac = CType(SData(4), Boolean)
        Catch ex As InvalidCastException
            Return "DATAERR"
        End Try
        m_gaiyo = SData(5)
        dwext = SData(6)
        If SData.Length >= 9 Then
            m_upmsg = SData(7)
            m_upiwe = SData(8)
        End If
        If SData.Length >= 10 Then
            dwhash = SData(9)
        End If
        If SData.Length >= 11 Then
            Try
                m_uacexec = CType(SData(10), Boolean)
            Catch ex As InvalidCastException

            End Try
        End If
        Return uf

    End Function
    ''' <summary>
    ''' Setting Ver before CheckUpdate changes the version that the downloaded one is compared
    ''' against.
    ''' </summary>
    Public Property Ver() As String
        Get
            Return m_ver
        End Get
        Set(ByVal value As String)
            m_ver = value
        End Set
    End Property
    Public ReadOnly Property Newver() As String
        Get
            Return m_newver
        End Get
    End Property
    Public Property Softname() As String
        Get
            Return m_softname
        End Get
        Set(ByVal value As String)
            m_softname = value
        End Set
    End Property
    Public ReadOnly Property Gaiyo() As String
        Get
            Return m_gaiyo
        End Get
    End Property
    Public ReadOnly Property Uac() As Boolean
        Get
            Return m_uac
        End Get
    End Property

    Public ReadOnly Property Uacexec() As Boolean
        Get
            Return m_uacexec
        End Get
    End Property

    Public ReadOnly Property Upmsg() As String
        Get
            Return m_upmsg
        End Get
    End Property
    Public ReadOnly Property Upiwe() As String
        Get
            Return m_upiwe
        End Get
    End Property
    ''' <summary>
    ''' True only when the last LoadData call found at least four fields.
    ''' </summary>
    Public ReadOnly Property Loaded() As Boolean
        Get
            Return m_Loaded
        End Get
    End Property


End Class
