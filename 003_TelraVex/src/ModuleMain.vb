' Holds the program-wide settings and shared helpers of a background synchronizer. procSetup reads
' the INI file into public fields, builds the SQL Server, MySQL and production connection strings
' with ChangeParamString, moves stored passwords to encrypted keys and derives the MD5 access
' codes, then prepares the temp and orders folders. PCH is the common log sink: it appends
' timestamped lines to the shared TextMessage buffer, raises IsChangeTextMessage and writes each
' line to a rotating file through PCH_Save. GetPost, GetPostCM and GetPostAmazonPhoto post
' hand-built JSON to web services and return a WResponce. procSetup must run before these, because
' they read the base names, codes and folders it fills.
Imports System.Net
Imports System.IO
Imports C1.C1Zip
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography
Imports Newtonsoft.Json


''' <summary>
''' Everything here is module-level, so each field is one shared value for the whole application,
''' and every form and thread reads and writes the same copy.
''' </summary>
Module ModuleMain
    Public PauseWork As Boolean     'приостановить работу
    Public frmLog1 As frmLog                'Лог
    Public frmSettings1 As frmSettings               'Настройки
    Public frmAbout1 As frmAbout
    Public SynchPriceList As TypeCheck = TypeCheck.NotCheck    ' синхронизировать прайслисты
    Public IsInternetPayment As TypeCheck = TypeCheck.NotCheck     ' обрабатывать платежи
    Public IsBranchOrders As TypeCheck = TypeCheck.NotCheck    ' обрабатывать заявки филиалов
    ''' <summary>
    ''' Shared in-memory log. PCH appends every line here, and PCH_Clear empties it once it passes
    ''' 30000 characters. Each change sets IsChangeTextMessage to True.
    ''' </summary>
    Public TextMessage As String                        'соощение в LOG
    Public TextMessageState As String                        'Статус
    Public IsChangeTextMessage As Boolean                        'были изменения
    Public IsWork As Boolean            'Идет работа
    Public IsError As Boolean                           'Была ошибка
    Public TempDir As String                            'Временный каталог
    ''' <summary>
    ''' Built in procSetup from a default string. Data Source, User ID, Password and Initial Catalog
    ''' are replaced only by INI values that differ from their defaults.
    ''' </summary>
    Public SQL_ConnectionString As String                   'Строка подключения к серверу SQL
    Public MySQL_ConnectionString As String                     'Строка подключения к серверу MySQL
    Public DpSQL_ConnectionString As String                   'Строка подключения к серверу SQL продукции
    Public OrdersFolder As String                   'Папка заявок
    Public ScanImageFolder As String                            'Папка сканированных изображений
    Public SynchroTimeM As Integer                      'Время синхронизации в минутах
    ''' <summary>
    ''' Parts of the SQL Server, MySQL and production connections, read in procSetup. The password
    ''' fields hold the decrypted text once setup has finished.
    ''' </summary>
    Private MSServerName As String
    Private MSPassword As String
    Private MSLogin As String
    Private MSBaseName As String
    Private MyServerName As String
    Private MyLogin As String
    Private MyPassword As String
    Private MyBaseName As String
    Private DpServerName As String                      'Имя сервера продукции
    Private DpLogin As String
    Private DpPassword As String
    Private DpBaseName As String
    ''' <summary>
    ''' MD5 of DpBaseName plus a fixed suffix, without lower-casing. GetPostAmazonPhoto sends it as
    ''' the code field.
    ''' </summary>
    Private DpCode As String                'Код доступа
    ''' <summary>
    ''' procSetup keeps this in 0..999; anything outside that range becomes 0.
    ''' </summary>
    Public Branch As Integer                            'Номер филиала
    Public IsCenter As Boolean                          'Центральный филиал
    Public BranchCount As Integer
    Public FullMessage As Boolean                       'Полное подробное сообщение
    Private CurrentLogFile As Byte                      'Номер текущего лога
    Public FTP_Login As String                    'Логин на сервере
    Public FTP_Password As String                      'Пароль на сервере
    Public FTP_Server As String                         'Сервер для заявок
    Public FTP_Dir As String                            'Каталог на сервере
    Public IsOpenZip As Boolean                         'Распаковывать Zip
    Public IsOpenRar As Boolean                         'Распаковывать Rar
    Public IsDownloadOrderOnly As Boolean                         'Скачивать только заявки на обработку
    Public IsUpdateSynchronizationStatusWEB As Boolean        'Обновлять состояние заявок на WEB
    Public Web_ServerPath As String              'Путь для запроса к WEB
    Public CheckNewVersionM As Integer                  'Проверка новой версии в минутах
    Public LastCheckNewVersion As Date                   'Последнее время проверки новой версии
    Public IsDownloadOtherBranchFiles As Boolean            ' Собирать заявки с других филиалов
    Public IsNoChangeImage As Boolean                           ' Не изменять изображения
    Public IsUploadRedTableFromCenter As Boolean                   ' Загружать красные таблицы из центра
    Public FirstDownloadDate As String               ' Первая дата скачивания WEB каталогов

    ''' <summary>
    ''' Number of the current rotating log file, from 1 to 10. PCH_Save reads it again from the INI
    ''' on every call and writes it back when it moves to the next file.
    ''' </summary>
    Private TelraVex_LogNum As Byte                              ' Номер лог файла для синхронизации
    Public StartTime As Date                    ' Время старта
    Public StartCount As Integer                   ' Количество запусков за день
    ''' <summary>
    ''' Key for Crypt and DeCrypt of the INI entries whose names end in C. procSetup rebuilds it on
    ''' each start from a fixed text, so stored values decrypt only while that text stays unchanged.
    ''' </summary>
    Public strPasw As String                         ' Пароль для шифрования строковых значения в INI файле
    Public RegionalTimeDelta As Byte              ' Смещение вренны для страны
    Private MySQLCommand1 As MySql.Data.MySqlClient.MySqlCommand         ' Команда запроса для MySQL
    Private SQLCommand1 As SqlClient.SqlCommand            ' Команда запроса для SQL
    Public FirstOrderID As Integer                 ' Первая по списку обрабочтке заявка
    Public NotifyMessage As String       ' Текст в системном лотке
    Public LastCheckUpdateBase As Date           ' Последняя проверка обновлений
    Public UpdateBaseNum As Integer                      ' Номер обновления баз данных
    Public WorkTimeTo As Date       ' Время окончания работы программы
    Public WorkTimeFrom As Date       ' Время старта работы программы
    Public IsRemoveWeekend As Boolean       ' Выходные не отрабатывать
    Public IsMoveOldFilesToArchive As Boolean       ' Переносить старые файлы в Архивную папку
    Public IsMoveOldFilesCheckInOrders As Boolean       ' Переносить просмотренные заявки в архив
    Public CountRecordsTableOrders As Integer       ' количество сдвигов счетчика WebService
    Public KeepMonthOldFiles As Integer       ' Сохранять файлы в архиве в количестве месяцев
    Public IsReloadTelraVex As Boolean       ' Произошла перезагрузка приложения
    Public verFtpWebProxy As String       ' Версия FtpWebProxy
    Public DpEnabled As Boolean       ' Включено ли продвижение фотографий на аплоад
    Public ApEnabled As Boolean       ' Включен ли уменьшенный аплоад
    Public ResizeAP As Boolean       ' Отправлять только уменьшенные копии
    Public RandomPriceListID As Integer       ' Идентификатор прайслиста (0 - последний)
    Public RandomClientNum As Integer       ' Номер версии клиентского модуля
    Public DeltaTimeWebServerSec As Integer       ' Смещение времени в секундах на вэб-сервере относительно основного
    Public DeltaTimeLocServerSec As Integer       ' Смещение времени в секундах на локальном сервере относительно основного
    Public MinFileSizeMbForMessage As Integer       ' Минимальный размер файла, по которому выводится предупрежденеи
    Public DpWebServiceCodeMD5 As String       ' MD5 код доступа к WebService синхронизации с сайтом продукции
    Public CmWebServiceCodeMD5 As String       ' MD5 код доступа к WebService синхронизации с сайтом Си Эм
    ''' <summary>
    ''' Each entry becomes one name:value pair in the JSON body built by GetPost or GetPostCM, and
    ''' ParamValue is inserted exactly as given.
    ''' </summary>
    Public WParams() As WParam                ' Параметры для отправки на вэб-сервис
    Public _ImageN As Integer       ' Счетчик фотографий
    Public IsCheckStartCM As Boolean       ' Проверка запуска CM.exe
    ''' <summary>
    ''' File name parts filled by GetFileVersionInfo. Version is either a number zero-padded to at
    ''' least 12 digits or "0" when the name carries no numeric suffix.
    ''' </summary>
    Public Structure FI
        Dim FullPath As String
        Dim PathDir As String
        Dim FullName As String
        Dim ShortName As String
        Dim Version As String
        Dim Extension As String
        Dim Name As String
    End Structure
    ''' <summary>
    ''' A negative value marks a request still running, zero marks completion, and positive values
    ''' mark failure or cancellation.
    ''' </summary>
    Public Enum ResponceState
        InProgress = -1
        IsComplete = 0
        IsError = 1
        IsCancel = 2
    End Enum
    ''' <summary>
    ''' Result of the three POST helpers. ReturnCode is the HTTP status, or 0 when no response was
    ''' read. JsonStr holds the body only for status 200 and is empty otherwise.
    ''' </summary>
    Public Structure WResponce
        Dim ReturnCode As Integer
        Dim JsonStr As String
    End Structure
    ''' <summary>
    ''' One extra field of a JSON request body. The POST helpers skip entries whose ParamName is
    ''' Nothing or blank.
    ''' </summary>
    Public Structure WParam
        Dim ParamName As String
        Dim ParamValue As String
    End Structure
    ''' <summary>
    ''' Shared by every StartProgramm call; its StartInfo is overwritten each time before Start.
    ''' </summary>
    Public myProcess As New Process     ' Переменная для загрузки программы

    ''' <summary>
    ''' Loads all settings from the INI file into the module fields, and rewrites or deletes some
    ''' INI entries on the way. It must run before the web, log-folder and connection helpers are
    ''' used. With On Error Resume Next, a failing statement is skipped and setup carries on, so a
    ''' field can keep whatever value it held before that statement.
    ''' </summary>
    Public Sub procSetup()
        On Error Resume Next
        Dim sit As Integer
        RandomPriceListID = 0
        PCH("Start setup.")
        TextMessage = ""
        IsChangeTextMessage = False
        TextMessageState = ""
        CountRecordsTableOrders = -1
        StartCount = 0
        RandomClientNum = 0
        ' DelayStartS is reset to 0 here and checked again near the end of setup.
        SetParamINI("DelayStartS", "0")
        SQL_ConnectionString = GetParamINI("SQL_ConnectionString", "Password=<DEFAULT_PASSWORD>; Persist Security Info=True;User ID=cm_prog;Connection Timeout = 45;Initial Catalog =CopyMaster;Data Source=(local)")
        strPasw = ""
        ' Builds the 15-character key from a fixed text. Character sit from the front is combined
        ' with Xor with character sit counted from the back, whose code is first raised by 5.
        For sit = 1 To 15
            strPasw = strPasw & Chr(Asc(Mid(" About technical support for this programm you must to address in company EXAMPLE SOFT Ltd. ", sit)) Xor (Asc(Right(" About technical support for this programm you must to address in company EXAMPLE SOFT Ltd. ", sit)) + 5))
        Next

        ' The default string carries the standard MySQL account. Later lines patch single keys
        ' only when the INI holds non-default values.
        MySQL_ConnectionString = GetParamINI("MySQL_ConnectionString", "Initial Catalog=copier_cm;Server=copier.example;Uid=cm_sync2;Pwd=" & DeCrypt("", strPasw) & ";Pooling=false;Connection Timeout=10;CharSet=utf8;Allow User Variables=True;")
        DpSQL_ConnectionString = GetParamINI("DpSQL_ConnectionString", "Initial Catalog=dp;Server=admin148.vendor.example;Uid=dp;Pwd=***;Pooling=false;Connection Timeout=10;CharSet=utf8")

        MSServerName = GetParamINI("MSServerName", "")
        ' An empty or missing MSServerName is written back to the INI as (local) and used as the
        ' server name.
        If MSServerName = "" Then
            SetParamINI("MSServerName", "(local)")
            MSServerName = "(local)"
        End If
        MSLogin = GetParamINI("MSLogin", "")
        ' A stored login equal to the default is removed from the INI, and an empty login falls
        ' back to the default on the next line, so only non-default logins stay in the file.
        If MSLogin = "cm_prog" Then
            DelParamINI("MSLogin")
        End If
        MSLogin = IIf(MSLogin = "", "cm_prog", MSLogin)
        ' The encrypted MSPasswordC key is tried first. Failing that, a plain MSPassword is
        ' encrypted into MSPasswordC unless it is the default, and the plain key is deleted.
        ' MSPassword then holds plain text for the connection string.
        MSPassword = GetParamINI("MSPasswordC", "")
        If MSPassword = "" Then
            MSPassword = GetParamINI("MSPassword", "")
            If MSPassword = "" Then
                MSPassword = "<DEFAULT_PASSWORD>"
            Else
                If MSPassword <> "<DEFAULT_PASSWORD>" Then
                    SetParamINI("MSPasswordC", Crypt(MSPassword, strPasw))
                End If
                DelParamINI("MSPassword")
            End If
        Else
            If MSPassword = "<DEFAULT_PASSWORD>" Then DelParamINI("MSPasswordC")
            ' A leftover plain MSPassword key is removed even when the encrypted key already
            ' exists.
            If GetParamINI("MSPassword", "") <> "" Then DelParamINI("MSPassword")
            MSPassword = DeCrypt(MSPassword, strPasw)
        End If
        MSBaseName = GetParamINI("MSBaseName", "CopyMaster")
        ' Each key is replaced only when its value differs from the one already in the default
        ' string. ChangeParamString leaves the string unchanged if the key name does not occur in
        ' it.
        If MSServerName <> "" Then SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "Data Source", MSServerName)
        If MSLogin <> "cm_prog" Then SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "User ID", MSLogin)
        If MSPassword <> "<DEFAULT_PASSWORD>" Then SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "Password", MSPassword)
        If MSBaseName <> "CopyMaster" Then SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "Initial Catalog", MSBaseName)

        ' The MySQL settings follow the same steps as SQL Server: read the name and login, take
        ' the encrypted password or migrate a plain one, then patch the default connection string.
        MyServerName = GetParamINI("MyServerName", "copier.example")
        MyLogin = GetParamINI("MyLogin", "cm_sync2")
        MyPassword = GetParamINI("MyPasswordC", "")
        If MyPassword = "" Then
            MyPassword = GetParamINI("MyPassword", "")
            If MyPassword = "" Then
            Else
                SetParamINI("MyPasswordC", Crypt(MyPassword, strPasw))
                DelParamINI("MyPassword")
            End If
        Else
            MyPassword = DeCrypt(MyPassword, strPasw)
            If GetParamINI("MyPassword", "") <> "" Then DelParamINI("MyPassword")
        End If

        MyBaseName = GetParamINI("MyBaseName", "")
        If MyServerName <> "copier.example" Then MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Server", MyServerName)
        If MyLogin <> "cm_sync2" Then MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Uid", MyLogin)
        If MyPassword <> DeCrypt("", strPasw) Then MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Pwd", MyPassword)
        If MyBaseName <> "copier_cm" Then MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Initial Catalog", MyBaseName)
        ' The hash uses the lower-cased MyBaseName, so it must come after MyBaseName is read.
        ' GetPostCM sends this value as its code field.
        CmWebServiceCodeMD5 = GetHashMD5(MyBaseName.ToLower & "<WEB_SERVICE_SALT>")

        ' The production settings repeat the same pattern, with DpPasswordC as the encrypted key
        ' and DpPassword as the plain one.
        DpServerName = GetParamINI("DpServerName", "admin148.vendor.example")
        DpLogin = GetParamINI("DpLogin", "dp")
        DpPassword = GetParamINI("DpPasswordC", "")
        If DpPassword = "" Then
            DpPassword = GetParamINI("DpPassword", "")
            If DpPassword = "" Then
            Else
                SetParamINI("DpPasswordC", Crypt(DpPassword, strPasw))
                DelParamINI("DpPassword")
            End If
        Else
            DpPassword = DeCrypt(DpPassword, strPasw)
            If GetParamINI("DpPassword", "") <> "" Then DelParamINI("DpPassword")
        End If
        DpBaseName = GetParamINI("DpBaseName", "")
        ' This hash lower-cases DpBaseName first, while DpCode below does not. GetPost sends this
        ' value and GetPostAmazonPhoto sends DpCode.
        DpWebServiceCodeMD5 = GetHashMD5(DpBaseName.ToLower & "<WEB_SERVICE_SALT>")
        If DpServerName <> "admin148.vendor.example" Then DpSQL_ConnectionString = ChangeParamString(DpSQL_ConnectionString, "Server", DpServerName)
        If DpLogin <> "dp" Then DpSQL_ConnectionString = ChangeParamString(DpSQL_ConnectionString, "Uid", DpLogin)
        If DpPassword <> "***" Then DpSQL_ConnectionString = ChangeParamString(DpSQL_ConnectionString, "Pwd", DpPassword)
        If DpBaseName <> "dp" Then DpSQL_ConnectionString = ChangeParamString(DpSQL_ConnectionString, "Initial Catalog", DpBaseName)
        DpCode = GetHashMD5(DpBaseName & ".upload.vendor.example")
        ' Each upload flag requires the one before it: ApEnabled needs DpEnabled, and ResizeAP
        ' needs ApEnabled. For example, ResizeAP=1 with DpEnabled=0 leaves all three False.
        DpEnabled = (GetParamINI("DpEnabled", "0") = "1")
        ApEnabled = (GetParamINI("ApEnabled", "0") = "1" And DpEnabled)
        ResizeAP = (GetParamINI("ResizeAP", "0") = "1" And ApEnabled)
        CurrentLogFile = GetParamINI("CurrentLogFile", "0")
        FullMessage = (GetParamINI("FullMessage", "0") = "1")
        ' Val turns the INI text into a number first. So "12abc" becomes 12 and plain text becomes
        ' 0 before the range check below.
        Dim strBranch As String = Val(GetParamINI("Branch", "0"))
        If IsNumeric(strBranch) Then
            Branch = CInt(strBranch)
        Else
            Branch = 0
        End If
        If Branch > 999 Or Branch < 0 Then Branch = 0
        ' FTP_Login and FTP_Password are cleared on every setup and are not read from the INI.
        FTP_Login = ""
        FTP_Password = ""
        FTP_Server = GetParamINI("FTP_Server", "copier.example")
        FTP_Dir = GetParamINI("FTP_Dir", "")
        Web_ServerPath = ""

        If FTP_Dir.Length > 5 Then
            Web_ServerPath = FTP_Dir.Trim.ToLower
            Web_ServerPath = IIf(Left(Web_ServerPath, 3).ToLower = "cm.", Mid(Web_ServerPath, 4), Web_ServerPath)
            Web_ServerPath = "www." & Left(Web_ServerPath, InStr(Web_ServerPath, "/upload", CompareMethod.Text) - 1)
            Web_ServerPath = Replace(Web_ServerPath, "/htdocs", "", 1, 1)
            Web_ServerPath = Replace(Web_ServerPath, "vendor.example", "copier.example", 1, 1)
            If InStr(Web_ServerPath, "copier.example", CompareMethod.Text) = 0 Then Web_ServerPath = Replace(Web_ServerPath, "co.il", "copier.example", 1, 1)
            ' A Web_ServerPath key in the INI overrides the derived value, which serves only as
            ' its default.
            Web_ServerPath = GetParamINI("Web_ServerPath", Web_ServerPath).Trim

            ' Trailing slashes are stripped, but a single character is left, so a value of "/"
            ' stays as it is.
            Do While Web_ServerPath.Length > 1 AndAlso Right(Web_ServerPath, 1) = "/"
                Web_ServerPath = Left(Web_ServerPath, Web_ServerPath.Length - 1)
            Loop
        End If

        LastCheckUpdateBase = DateAdd(DateInterval.Month, -1, Now)
        ' The default is three days before today in yyyyMMdd form. It applies only when the INI
        ' has no value.
        FirstDownloadDate = GetParamINI("FirstDownloadDate", Format(DateAdd(DateInterval.Day, -3, Now), "yyyyMMdd"))
        OrdersFolder = GetParamINI("OrdersFolder", "c:\CMOrders")
        ScanImageFolder = GetParamINI("ScanImageFolder", "")

        ' A non-numeric value falls back to 1 minute, and the result is capped at 100. No lower
        ' bound is applied.
        Dim strSynchroTimeM As String = GetParamINI("SynchroTimeM", "1")
        If IsNumeric(strSynchroTimeM) Then
            SynchroTimeM = CInt(strSynchroTimeM)
        Else
            SynchroTimeM = 1
        End If
        SynchroTimeM = IIf(SynchroTimeM > 100, 100, SynchroTimeM)
        Dim strCheckNewVersionM As String = GetParamINI("CheckNewVersionM", "60")
        If IsNumeric(strCheckNewVersionM) Then
            CheckNewVersionM = CInt(strCheckNewVersionM)
        Else
            CheckNewVersionM = 60
        End If
        CheckNewVersionM = IIf(CheckNewVersionM > 180, 180, CheckNewVersionM)
        ' Moves the last-check time back by CheckNewVersionM minus 30 minutes. With the default of
        ' 60, it becomes Now minus 30 minutes; with the cap of 180, Now minus 150 minutes.
        LastCheckNewVersion = DateAdd(DateInterval.Minute, 30 - CheckNewVersionM, Now)
        If GetParamINI("IsOpenRar", "1") = "0" Then IsOpenRar = False Else IsOpenRar = True
        If GetParamINI("IsOpenZip", "1") = "0" Then IsOpenZip = False Else IsOpenZip = True
        If GetParamINI("IsDownloadOrderOnly", "0") = "1" Then IsDownloadOrderOnly = True Else IsDownloadOrderOnly = False
        TelraVex_LogNum = GetParamINI("TelraVex_LogNum", "1")

        ' IsUpdateSynchronizationStatusWEB is True for any stored value other than 0.
        If GetParamINI("IsUpdateSynchronizationStatusWEB", "1") = 0 Then
            IsUpdateSynchronizationStatusWEB = False
        Else
            IsUpdateSynchronizationStatusWEB = True
        End If

        If GetParamINI("DelayStartS", "0") <> "0" Then SetParamINI("DelayStartS", "0")

        If GetParamINI("IsDownloadOtherBranchFiles", "0") = "1" Then IsDownloadOtherBranchFiles = True Else IsDownloadOtherBranchFiles = False
        If GetParamINI("IsNoChangeImage", "0") = "1" Then IsNoChangeImage = True Else IsNoChangeImage = False
        If GetParamINI("IsRemoveWeekend", "1") = "1" Then IsRemoveWeekend = True Else IsRemoveWeekend = False
        ' CDate("07:00") yields a time on year 1. The next line moves such values forward by 2000
        ' years, to year 2001, so only the time of day carries the setting. An unparsable value
        ' falls back to 07:00.
        Dim strWorkTimeFrom As String = GetParamINI("WorkTimeFrom", "07:00")
        If IsDate(strWorkTimeFrom) Then
            WorkTimeFrom = CDate(strWorkTimeFrom)
        Else
            WorkTimeFrom = TimeSerial(7, 0, 0)
        End If
        WorkTimeFrom = IIf(Year(WorkTimeFrom) < 2000, DateAdd(DateInterval.Year, 2000, WorkTimeFrom), WorkTimeFrom)

        ' Same treatment for the end of the work window, with a default of 19:00.
        Dim strWorkTimeTo As String = GetParamINI("WorkTimeTo", "19:00")
        If IsDate(strWorkTimeTo) Then
            WorkTimeTo = CDate(strWorkTimeTo)
        Else
            WorkTimeTo = TimeSerial(19, 0, 0)
        End If
        WorkTimeTo = IIf(Year(WorkTimeTo) < 2000, DateAdd(DateInterval.Year, 2000, WorkTimeTo), WorkTimeTo)

        If GetParamINI("IsMoveOldFilesToArchive", "0") = 1 Then IsMoveOldFilesToArchive = True Else IsMoveOldFilesToArchive = False
        If GetParamINI("IsMoveOldFilesCheckInOrders", "0") = 1 Then IsMoveOldFilesCheckInOrders = True Else IsMoveOldFilesCheckInOrders = False
        ' A non-numeric value falls back to 6 months. The result is then clamped to 0..18, so for
        ' example 24 becomes 18 and -3 becomes 0.
        Dim strKeepMonthOldFiles As String = GetParamINI("KeepMonthOldFiles", "6")
        If IsNumeric(strKeepMonthOldFiles) Then
            KeepMonthOldFiles = CInt(strKeepMonthOldFiles)
        Else
            KeepMonthOldFiles = 6
        End If
        KeepMonthOldFiles = IIf(KeepMonthOldFiles > 18, 18, KeepMonthOldFiles)
        KeepMonthOldFiles = IIf(KeepMonthOldFiles < 0, 0, KeepMonthOldFiles)

        Dim VerDLL As String
        ' The proxy DLL version is recorded only when the file sits in the application folder;
        ' otherwise verFtpWebProxy keeps its earlier value.
        VerDLL = AppDir() & "CM.FtpWebProxy.dll"
        If File.Exists(VerDLL) Then
            verFtpWebProxy = GetFileVersion(VerDLL).ToString
        End If
        If GetParamINI("IsUploadRedTableFromCenter", "0") = 1 Then IsUploadRedTableFromCenter = True Else IsUploadRedTableFromCenter = False

        ' The value is raised to at least 50 MB, so an INI value of 20 becomes 50.
        Dim strMinFile As String = GetParamINI("MinFileSizeMbForMessage", "100")
        If IsNumeric(strMinFile) Then
            MinFileSizeMbForMessage = CInt(strMinFile)
        Else
            MinFileSizeMbForMessage = 60
        End If
        MinFileSizeMbForMessage = IIf(MinFileSizeMbForMessage < 50, 50, MinFileSizeMbForMessage)

        ' CreateTempDir and CheckFileCSS both use OrdersFolder, so they must run after it has been
        ' read.
        CreateTempDir()
        CheckFileCSS()
        _ImageN = 0

        If GetParamINI("IsCheckStartCM", "0") = 1 Then IsCheckStartCM = True Else IsCheckStartCM = False

        PCH("Finish setup.")

    End Sub
    ''' <summary>
    ''' Stops the program abruptly with End. Dispose is not run on open objects, and forms do not
    ''' close in the normal way.
    ''' </summary>
    Public Sub procExit()
        End
    End Sub
    ''' <summary>
    ''' Only logs the SQL error number, message and procedure name through PCH; no box is shown.
    ''' </summary>
    Public Sub MsgErSQL(er As SqlClient.SqlException, Optional intMsgBoxStyle As Integer = MsgBoxStyle.Exclamation)

        PCH("Error! Error N " & CStr(er.Number) & vbCrLf & er.Message & vbCrLf & er.Procedure)

    End Sub
    ''' <summary>
    ''' Picks a TempCM subfolder under the folder in the Temp environment variable, or under the
    ''' program folder when that folder is missing. It creates TempCM, OrdersFolder\Programm and
    ''' StartupPath\Temp, then deletes old files from TempCM. A failure in either of the first two
    ''' blocks shows a box and skips everything after it, including the cleanup.
    ''' </summary>
    Private Sub CreateTempDir()
        Try
            ' If the Temp variable is not set, Trim fails on Nothing. The catch then shows a
            ' message, and TempDir stays unset.
            TempDir = Environment.GetEnvironmentVariable("Temp").Trim
            If Directory.Exists(TempDir) Then
                ' Ensures a trailing backslash before the subfolder name is appended.
                TempDir = TempDir & IIf(Right(TempDir, 1) = "\", "", "\")
            Else
                TempDir = Application.StartupPath
                TempDir = TempDir & IIf(Right(TempDir, 1) = "\", "", "\")
            End If
            TempDir = TempDir & "TempCM\"
            If Not Directory.Exists(TempDir) Then
                Directory.CreateDirectory(TempDir)
            End If
            If Not Directory.Exists(OrdersFolder & "\Programm") Then
                Directory.CreateDirectory(OrdersFolder & "\Programm")

            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "Error Create TempDir!", vbCritical)
            Exit Sub
        End Try

        Try
            If Not Directory.Exists(Application.StartupPath & "\Temp") Then
                Directory.CreateDirectory(Application.StartupPath & "\Temp")
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "Error Create: " & Application.StartupPath & "\Temp", vbCritical)
            Exit Sub
        End Try
        Try
            If Not Directory.Exists(OrdersFolder & "\Programm") Then
                Directory.CreateDirectory(OrdersFolder & "\Programm")

            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "Error CreateDirectory " & OrdersFolder & "\Programm", vbCritical)
        End Try

        Try
            Dim di As New IO.DirectoryInfo(TempDir)
            Dim fi As IO.FileInfo
            For Each fi In di.GetFiles
                ' DateDiff counts the hour boundaries crossed since the last access, so a file is
                ' removed once more than three have passed. Subfolders are not touched.
                If DateDiff(DateInterval.Hour, fi.LastAccessTime, Now) > 3 Then fi.Delete()
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub
    ''' <summary>
    ''' Adds one log entry and forwards the formatted text to PCH_Save. Empty text is ignored. A
    ''' buffer over 30000 characters is cleared first, so the in-memory log keeps only recent output
    ''' while the files keep every line.
    ''' </summary>
    Public Sub PCH(Text As String, Optional AddNewLine As Boolean = True, Optional AddToPreviusLine As Boolean = False, Optional FileLogName As String = "")
        If Text = "" Then Exit Sub
        If TextMessage Is Nothing Then
            TextMessage = ""
        End If
        If TextMessage.Length > 30000 Then
            PCH_Clear()
        End If

        IsChangeTextMessage = True
        ' For Text "Done" the result is "dd/MM/yy HH:mm:ss Done" followed by CRLF, with the
        ' current date and time. With AddToPreviusLine the timestamp is left out, so the text
        ' continues the previous entry. Doubled CRLF pairs collapse to one.
        Text = Replace(IIf(AddToPreviusLine = False, Format(Now, "dd/MM/yy HH:mm:ss "), "") & Text & IIf(AddNewLine = True, vbCrLf, ""), vbCrLf & vbCrLf, vbCrLf)
        TextMessage = TextMessage.Trim
        ' The buffer is trimmed, and a line break is restored before a new timestamped entry, so
        ' each such entry starts on its own line.
        If TextMessage.Length > 2 Then
            If Right(TextMessage, 2) <> vbCrLf AndAlso AddToPreviusLine = False Then TextMessage = TextMessage & vbCrLf
        End If
        TextMessage = TextMessage & Text
        TextMessage = Replace(TextMessage, vbCrLf & vbCrLf, vbCrLf)
        ' DoEvents around the file write lets the UI repaint while logging, and may run other
        ' queued event handlers in between.
        Application.DoEvents()
        PCH_Save(Text, FileLogName)
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Refreshes and activates the log form only when it exists and is not disposed; otherwise it
    ''' just processes pending UI events.
    ''' </summary>
    Public Sub ShowLog()
        If frmLog1 Is Nothing OrElse frmLog1.IsDisposed = True Then
        Else
            frmLog1.ShowMess()
            frmLog1.Activate()
        End If
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Appends text to a log file. Without FileLogName it uses the rotating files
    ''' TelraVex_LogNum1.txt to TelraVex_LogNum10.txt in the program folder. With FileLogName it
    ''' writes to name_yyyyMMdd.txt, one file per day. Errors show a message box.
    ''' </summary>
    Public Sub PCH_Save(TextMes As String, Optional FileLogName As String = "")
        Dim strpath As String
        Dim StrLog As StreamWriter
        Dim strLogNum As String
        Dim MaxCountLogFiles As Integer = 10            ' макс. количество лог файлов для сохранения
        Dim MaxSizeLogFile As Integer = 2000000                      ' макс размер файла в байтах
        Try
            strLogNum = GetParamINI("TelraVex_LogNum", "1")
            If IsNumeric(strLogNum) Then
                TelraVex_LogNum = CInt(strLogNum)
                ' Out-of-range or non-numeric INI values restart rotation at file 1.
                If TelraVex_LogNum > MaxCountLogFiles Or TelraVex_LogNum < 1 Then
                    TelraVex_LogNum = 1
                End If
            Else
                TelraVex_LogNum = 1
            End If
            If FileLogName.Length = 0 Then
                strpath = Application.StartupPath & "\TelraVex_LogNum" & Format(TelraVex_LogNum, "0") & ".txt"
                ' When the current file passes 2,000,000 bytes, the number moves on and is saved
                ' to the INI, and the target file is deleted so the line starts a fresh file.
                ' Example: file 10 is full, so the number wraps to 1 and TelraVex_LogNum1.txt is
                ' cleared, keeping at most ten rotating files.
                If File.Exists(strpath) AndAlso GetFileSize(strpath) > MaxSizeLogFile Then
                    TelraVex_LogNum = TelraVex_LogNum + 1
                    TelraVex_LogNum = IIf(TelraVex_LogNum > MaxCountLogFiles, 1, TelraVex_LogNum)
                    SetParamINI("TelraVex_LogNum", Format(TelraVex_LogNum, "0"))
                    strpath = Application.StartupPath & "\TelraVex_LogNum" & Format(TelraVex_LogNum, "0") & ".txt"
                    File.Delete(strpath)
                End If
            Else
                'Log_Reports_test_20180803.txt
                strpath = Application.StartupPath & "\" & FileLogName & "_" & Format(Now, "yyyyMMdd") & ".txt"
            End If
            ' AppendText creates the file when it is missing. The writer is closed after each
            ' line, so no handle stays open between calls.
            StrLog = File.AppendText(strpath)
            StrLog.WriteLine(TextMes)
            StrLog.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Empties the buffer and sets the change flag, so the change is picked up like any new line.
    ''' </summary>
    Public Sub PCH_Clear()
        TextMessage = ""
        IsChangeTextMessage = True
    End Sub
    ''' <summary>
    ''' Creates OrdersFolder\OrderForms\css and writes a default style.css there only when the file
    ''' is missing; an existing stylesheet is left as it is. Failures are logged, not raised.
    ''' </summary>
    Private Sub CheckFileCSS()
        Dim strCSS As String

        Try
            If Not Directory.Exists(OrdersFolder & "\OrderForms\css") Then Directory.CreateDirectory(OrdersFolder & "\OrderForms\css")
        Catch ex As Exception
            PCH("Error! Folder " & OrdersFolder & " is not exists!")
        End Try

        Try
            If Not File.Exists(OrdersFolder & "\OrderForms\css\style.css") Then
                ' Default rules for the order form pages; INPUT fields use right-to-left text
                ' direction.
                strCSS = "BODY {" & vbCrLf &
"	FONT-SIZE: 14px; FONT-FAMILY: Arial,Verdana,Tahoma; BACKGROUND-COLOR: white" & vbCrLf &
"}" & vbCrLf &
"A {" & vbCrLf &
"	COLOR: black" & vbCrLf &
"}" & vbCrLf &
"A:hover {" & vbCrLf &
"	COLOR: #c89f83; TEXT-DECORATION: none" & vbCrLf &
"}" & vbCrLf &
"TD {" & vbCrLf &
"	FONT-SIZE: 14px; FONT-FAMILY: Arial,Verdana,Tahoma; TEXT-ALIGN: right" & vbCrLf &
"}" & vbCrLf &
".nested {" & vbCrLf &
"	" & vbCrLf &
"}" & vbCrLf &
".nested TABLE {" & vbCrLf &
"	BACKGROUND-COLOR: #e5e5e5" & vbCrLf &
"}" & vbCrLf &
"INPUT {" & vbCrLf &
"	FONT-SIZE: 14px; WIDTH: 97%; DIRECTION: rtl; FONT-FAMILY: Arial,Verdana,Tahoma" & vbCrLf &
"}" & vbCrLf &
".tableHeader {" & vbCrLf &
"	FONT-WEIGHT: bold; BACKGROUND-COLOR: #c89f83" & vbCrLf &
"}" & vbCrLf &
".dataBlock {" & vbCrLf &
"	BACKGROUND-COLOR: #ffffff" & vbCrLf &
"}" & vbCrLf &
".columnBlock {" & vbCrLf &
"	BACKGROUND-COLOR: #d9b7b8" & vbCrLf &
"}" & vbCrLf &
".style1 {" & vbCrLf &
"	FONT-SIZE: 16px" & vbCrLf &
"}" & vbCrLf &
".style4 {" & vbCrLf &
"	FONT-SIZE: small; FONT-FAMILY: serif" & vbCrLf &
"}" & vbCrLf &
".style5 {" & vbCrLf &
"	MARGIN-LEFT: 0px" & vbCrLf &
"}" & vbCrLf &
".style6 {" & vbCrLf &
"	TEXT-ALIGN: center" & vbCrLf &
"}" & vbCrLf &
".style7 {" & vbCrLf &
"	FONT-SIZE: xx-large" & vbCrLf &
"}" & vbCrLf &
".style13 {" & vbCrLf &
"	FONT-SIZE: 12pt" & vbCrLf &
"}" & vbCrLf &
".style15 {" & vbCrLf &
"	FONT-WEIGHT: bold; FONT-SIZE: 14px" & vbCrLf &
"}" & vbCrLf &
".style16 {" & vbCrLf &
"	FONT-WEIGHT: bold; FONT-SIZE: 14pt" & vbCrLf &
"}" & vbCrLf &
"#overallMaskLayer {" & vbCrLf &
"	DISPLAY: none; Z-INDEX: 10; FILTER: Alpha(Opacity=1); LEFT: 0px; POSITION: absolute; TOP: 0px; BACKGROUND-COLOR: #ffffff" & vbCrLf &
"}" & vbCrLf &
"#messageLayer {" & vbCrLf &
"	BORDER-RIGHT: red 1px solid; BORDER-TOP: red 1px solid; DISPLAY: none; Z-INDEX: 11; BORDER-LEFT: red 1px solid; WIDTH: 500px; BORDER-BOTTOM: red 1px solid; POSITION: absolute; HEIGHT: 100px; BACKGROUND-COLOR: #d9b7b8" & vbCrLf &
"}"

                Dim strCSSlog As StreamWriter
                strCSSlog = File.CreateText(OrdersFolder & "\OrderForms\css\style.css")
                strCSSlog.Write(strCSS)
                strCSSlog.Flush()
                strCSSlog.Close()

            End If
        Catch ex As Exception
            PCH("File " & OrdersFolder & "\OrderForms\css\style.css is not exists!")
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Replaces the value of one key in a semicolon-separated key=value string. The key is found
    ''' case-insensitively as a substring, and the first occurrence wins. An absent key returns the
    ''' input unchanged. Example: "A=1;User ID=x;B=2" with "User ID" and "y" gives "A=1;User
    ''' ID=y;B=2". When no ";" follows the key, everything after it is replaced.
    ''' </summary>
    Public Function ChangeParamString(ParamString As String, ParamName As String, NewValue As String) As String
        Dim i, ii As Integer
        Dim Temp As String
        Temp = ParamString
        i = InStr(ParamString, ParamName, CompareMethod.Text)
        If i Then
            ii = InStr(i, ParamString, ";", CompareMethod.Text)
            If ii = 0 Then
                Temp = Left(ParamString, i - 1) & ParamName & "=" & NewValue
            Else
                Temp = Left(ParamString, i - 1) & ParamName & "=" & NewValue & Mid(ParamString, ii)
            End If
        End If
        ChangeParamString = Temp
    End Function
    ''' <summary>
    ''' Reads the trimmed value of a key in a semicolon-separated key=value string, or "" when the
    ''' key is absent. Example: "Server=abc;Uid=u" with "Uid" finds the "=" after the match and
    ''' returns "u", since no ";" follows.
    ''' </summary>
    Public Function GetParamString(ParamString As String, ParamName As String) As String
        Dim i, ii As Integer
        Dim Temp As String
        Temp = ""
        i = InStr(ParamString, ParamName, CompareMethod.Text)
        If i Then
            i = InStr(i, ParamString, "=", CompareMethod.Text)
            ii = InStr(i, ParamString, ";", CompareMethod.Text)
            If ii = 0 Then
                Temp = Mid(ParamString, i + 1)
            Else
                Temp = Mid(ParamString, i + 1, ii - i - 1)
            End If
            Temp = Temp.Trim
        End If
        GetParamString = Temp
    End Function
    ''' <summary>
    ''' Lists an FTP directory and returns its entries split on CRLF, with names decoded as
    ''' Windows-1255 (Hebrew). Because of On Error Resume Next, a failed step is skipped along with
    ''' its effect, and the function can return Nothing when the listing fails.
    ''' </summary>
    Private Function checkFtp(serverUri As String) As String()
        Dim request As FtpWebRequest
        request = DirectCast(WebRequest.Create(serverUri), FtpWebRequest)
        On Error Resume Next

        request.UseBinary = False
        request.UsePassive = True
        request.Credentials = (New NetworkCredential("ftpadmin", FTP_Password))
        request.Method = WebRequestMethods.Ftp.ListDirectory
        Dim response As FtpWebResponse = DirectCast(request.GetResponse, FtpWebResponse)
        Dim s As System.IO.Stream = response.GetResponseStream
        Dim r As New System.IO.StreamReader(s, System.Text.Encoding.GetEncoding(1255))

        Return r.ReadToEnd.Split(New String() {ControlChars.CrLf}, StringSplitOptions.RemoveEmptyEntries)

    End Function
    Public Function VersionToLong(ver As Version) As Long
        Return ver.Major * 1000000000L + ver.Minor * 1000000L + ver.Build * 1000L + ver.Revision
    End Function
    ''' <summary>
    ''' Parses "yyyy-MM-dd" or "yyyy-MM-dd HH:mm:ss" and falls back to DefaultDateTime. Compact
    ''' input with no dash and more than 7 characters gets dashes inserted first. Example:
    ''' "20240105" becomes "2024-01-05", and "20240105 13:45:10" becomes the 19-character form.
    ''' </summary>
    Public Function GetDateTimeFromString(strDateTime As String, DefaultDateTime As Date) As Date
        Dim dtDefault As Date = DefaultDateTime
        If InStr(strDateTime, "-") = 0 And Len(strDateTime) > 7 Then strDateTime = Left(strDateTime, 4) & "-" & Mid(strDateTime, 5, 2) & "-" & Mid(strDateTime, 7, 2) & Mid(strDateTime, 9)
        Try
            Dim dt As Date
            strDateTime = strDateTime.Trim
            Select Case strDateTime.Length
                Case 10
                    ' Only lengths 10 and 19 are parsed; any other length keeps the default.
                    ' Invalid parts, such as month 13, raise an error that is caught, and the
                    ' default is returned.
                    dt = New Date(Left(strDateTime, 4), Mid(strDateTime, 6, 2), Mid(strDateTime, 9, 2))
                Case 19
                    dt = New Date(Left(strDateTime, 4), Mid(strDateTime, 6, 2), Mid(strDateTime, 9, 2), Mid(strDateTime, 12, 2), Mid(strDateTime, 15, 2), Mid(strDateTime, 18, 2))
                Case Else
                    Exit Try
            End Select
            dtDefault = dt

        Catch ex As Exception
        End Try
        Return dtDefault
    End Function
    ''' <summary>
    ''' Splits a path into folder, file name, extension, base name, and a numeric version after the
    ''' last underscore. Example: "C:\dir\Tool_123.exe" gives PathDir "C:\dir", Extension "exe",
    ''' ShortName "Tool_123", Name "Tool" and Version "000000000123". "report.pdf" gives Version "0"
    ''' and Name "report".
    ''' </summary>
    Public Function GetFileVersionInfo(FullPath As String) As FI
        Dim FinfoVal As FI
        FinfoVal.Extension = ""
        FinfoVal.FullName = ""
        FinfoVal.PathDir = ""
        FinfoVal.ShortName = ""
        FinfoVal.Version = ""
        FinfoVal.Name = ""
        FullPath = FullPath.Trim
        FinfoVal.FullPath = FullPath
        Try

            Dim ch As String
            ' The separator is "/" if the path contains any slash, otherwise a backslash, so a
            ' mixed path splits at its last forward slash.
            ch = IIf(InStr(FullPath, "/") > 0, "/", "\")
            Dim iv As Integer = InStrRev(FullPath, ch)
            If iv > 0 Then
                FinfoVal.FullName = Mid(FullPath, iv + 1)
                FinfoVal.PathDir = Left(FullPath, iv - 1)
            Else
                FinfoVal.FullName = FullPath
                FinfoVal.PathDir = ""
            End If
            iv = InStrRev(FinfoVal.FullName, ".")
            If iv > 0 Then
                FinfoVal.Extension = Mid(FinfoVal.FullName, iv + 1)
                FinfoVal.ShortName = Left(FinfoVal.FullName, iv - 1)
            Else
                FinfoVal.Extension = ""
                FinfoVal.ShortName = FinfoVal.FullName
            End If
            iv = InStrRev(FinfoVal.ShortName, "_")
            If iv > 0 Then
                FinfoVal.Version = Mid(FinfoVal.ShortName, iv + 1)
                FinfoVal.Name = Left(FinfoVal.ShortName, iv - 1)
            Else
                FinfoVal.Version = ""
                FinfoVal.Name = FinfoVal.ShortName
            End If
            ' A non-numeric suffix is not treated as a version: Version becomes "0" and Name keeps
            ' the whole ShortName, underscore included.
            If Not IsNumeric(FinfoVal.Version) Then
                FinfoVal.Version = "0"
                FinfoVal.Name = FinfoVal.ShortName
            Else
                FinfoVal.Version = FinfoVal.Version.Trim
                ' Zero-padding to 12 digits lets versions compare correctly as text. For example,
                ' 99 becomes 000000000099 and sorts before 000000000100. Longer values are kept as
                ' they are.
                FinfoVal.Version = IIf(FinfoVal.Version.Length < 12, Right("000000000000" & FinfoVal.Version, 12), FinfoVal.Version)
            End If

        Catch ex As Exception
        End Try
        Return FinfoVal

    End Function
    ''' <summary>
    ''' Shows a message through the WScript.Shell Popup method, which closes itself after TimeSec
    ''' seconds. Popup returns -1 on timeout, or the code of the pressed button. The text is logged
    ''' after the popup closes. NoPCH suppresses only the logging of a COM failure, and in that case
    ''' the result is 0.
    ''' </summary>
    Public Function MsgBoxEx(MsgText As String, Optional Type As MsgBoxStyle = MsgBoxStyle.Information, Optional Title As String = "", Optional TimeSec As Integer = 10, Optional NoPCH As Boolean = False) As MsgBoxResult
        Try
            If Title = "" Then
                MsgBoxEx = CreateObject("WScript.Shell").Popup(MsgText, TimeSec, , Type)
            Else
                MsgBoxEx = CreateObject("WScript.Shell").Popup(MsgText, TimeSec, Title, Type)
            End If
            PCH(Format(Now, "HH:mm:ss") & " MsgBoxEx! " & MsgText)
            Exit Function
        Catch ex As Exception
            If NoPCH = False Then PCH(Format(Now, "HH:mm:ss") & " MsgBoxEx! " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Builds the SQL error text plus the optional AddText and shows it with MsgBoxEx using the
    ''' given style and title. It then logs the text, which MsgBoxEx also logs.
    ''' </summary>
    Public Sub MsgErSqlEx(er As SqlClient.SqlException, Optional intMsgBoxStyle As Integer = MsgBoxStyle.Exclamation, Optional TitleText As String = "", Optional AddText As String = "", Optional TimeSec As Integer = 10, Optional NoPCH As Boolean = False)
        Dim mes As String
        Try
            mes = "Error! Error N " & CStr(er.Number) & vbCrLf & er.Message & vbCrLf & er.Procedure
            mes = mes & IIf(Len(AddText) > 0, vbCrLf & AddText, "")
            MsgBoxEx(mes, intMsgBoxStyle, TitleText)
            PCH(Format(Now, "HH:mm:ss") & " MsgBoxEx! " & mes)
            Exit Sub
        Catch ex As Exception
            If NoPCH = False Then PCH(Format(Now, "HH:mm:ss") & " MsgBoxEx! " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 32 lowercase hex digits. ASCII encoding turns every non-ASCII character into "?"
    ''' before hashing.
    ''' </summary>
    Public Function GetHashMD5(strToHash As String) As String
        Dim md5Obj As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)
        bytesToHash = md5Obj.ComputeHash(bytesToHash)
        Dim strResult_ As New StringBuilder()
        For Each b As Byte In bytesToHash
            strResult_.Append(b.ToString("x2"))
        Next
        Return strResult_.ToString()
    End Function
    ''' <summary>
    ''' Reports whether the current process runs as 64-bit, judged by pointer size rather than by
    ''' the bitness of Windows.
    ''' </summary>
    Public Function Check_x64() As Boolean
        Check_x64 = (IntPtr.Size = 8)
    End Function
    ''' <summary>
    ''' With AddToFile False, the file is deleted first, so the text replaces its contents;
    ''' otherwise the line is appended. AppendText creates a missing file. Errors go to the log.
    ''' </summary>
    Public Sub Text_to_File(PathFile As String, TextMes As String, Optional AddToFile As Boolean = True)
        Try
            If File.Exists(PathFile) AndAlso AddToFile = False Then File.Delete(PathFile)
            Dim writer As StreamWriter
            writer = File.AppendText(PathFile)
            writer.WriteLine(TextMes)
            writer.Close()

        Catch ex As Exception
            PCH(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs an existing executable and logs its standard output. It first waits about six seconds;
    ''' then, when IsCheckLoadProgramm is set, it keeps waiting while a process with the same name
    ''' is running. Empty or missing paths return at once without a log entry.
    ''' </summary>
    Public Sub StartProgramm(PathProgram As String, Optional IsCheckLoadProgramm As Boolean = True)
        PathProgram = PathProgram.Trim
        If PathProgram.Length = 0 Then Exit Sub
        If Not File.Exists(PathProgram) Then Exit Sub

        Dim NameProgram As String = GetFileNameOnly(PathProgram)
        Dim i, ii, jj As Integer
        jj = 5
        Try
            ' A fixed countdown of six one-second pauses, with i running from 0 to 5, before
            ' anything else happens.
            For i = 0 To jj
                Console.WriteLine("Start " & NameProgram)
                Console.WriteLine("Wait! " & jj & " sec.")
                Thread.Sleep(1000)
                Console.Clear()
            Next
            ii = 0
            If IsCheckLoadProgramm = True Then

                ' While a process with the same name is running, the method waits another six
                ' seconds per round. After 21 rounds, about 126 seconds, it gives up without
                ' starting the program.
                Do While CheckLoadProgramm(NameProgram) = True
                    Console.WriteLine("The " & NameProgram & " is loaded!")
                    jj = IIf(jj < 5, 5, jj)
                    For i = 0 To jj
                        Console.WriteLine("Start " & NameProgram)
                        Console.WriteLine("Wait! " & jj & " sec.")
                        Thread.Sleep(1000)
                        Console.Clear()
                    Next

                    ii = ii + 1
                    If ii > 20 Then
                        Console.WriteLine("Error! The " & NameProgram & " is loaded!")
                        Exit Sub
                    End If
                Loop
            End If
        Catch ex As Exception
            MsgBoxEx("Error start " & NameProgram & "!" & vbCrLf & ex.Message, vbCritical)
        End Try

        PCH("Start: " & PathProgram)

        Try
            If File.Exists(PathProgram) Then
                NameProgram = ""
                myProcess.StartInfo.UseShellExecute = False
                myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                myProcess.StartInfo.RedirectStandardOutput = True
                myProcess.StartInfo.FileName = PathProgram
                myProcess.Start()
                ' Reading all standard output before WaitForExit keeps the child from stalling on
                ' a full output pipe. The call blocks until the program ends, and its output is
                ' then logged.
                NameProgram = myProcess.StandardOutput.ReadToEnd()
                myProcess.WaitForExit()

                PCH(NameProgram)
            Else
                MsgBoxEx("File " & PathProgram & " is not found!", vbCritical)
            End If

        Catch ex As Exception
            MsgBoxEx("Error start " & NameProgram & "!" & vbCrLf & ex.Message, vbCritical)
        End Try

    End Sub
    ''' <summary>
    ''' GetProcessesByName matches the process name without path or .exe extension, so the caller
    ''' must pass the bare name.
    ''' </summary>
    Public Function CheckLoadProgramm(ProgrammName As String) As Boolean
        If (Process.GetProcessesByName(ProgrammName).Length > 0) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Posts the upload query to the photo service and returns its JSON. ReturnCode stays 0 and
    ''' JsonStr stays empty when anything fails, and the error is logged.
    ''' </summary>
    Public Function GetPostAmazonPhoto(LastDateTime As String, Optional RowLimit As Integer = 0) As WResponce
        GetPostAmazonPhoto.JsonStr = ""
        GetPostAmazonPhoto.ReturnCode = 0
        Dim myWebClient As New WebClient()
        Dim req As HttpWebRequest
        Dim res As HttpWebResponse
        Dim jsonString As String
        Dim WebPath As String
        Try

            myWebClient.Credentials = CredentialCache.DefaultCredentials
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            'тип шифрование с версии перекрыт. Библиотек .Net Framework 4.
            ServicePointManager.Expect100Continue = True
            ' ResizeAP selects the endpoint for resized copies. It can be True only when ApEnabled
            ' and DpEnabled are also True.
            WebPath = IIf(ResizeAP, "https://upload.vendor.example/photouploader/telravex/Orders/getResizedOrders", "https://upload.vendor.example/photouploader/telravex/Orders/getOrders")

            req = DirectCast(WebRequest.Create(WebPath), HttpWebRequest)
            req.ContentType = "application/json"
            req.Method = "POST"
            req.AllowAutoRedirect = True
            req.KeepAlive = False
            req.ProtocolVersion = HttpVersion.Version10
            req.ServicePoint.ConnectionLimit = 1

            ' The body has the form {"code":"…", "client":"DpBaseName", "datetime":"LastDateTime",
            ' "limit":0}. Values are concatenated without escaping, so they must not contain
            ' quotes or backslashes. limit is written as an unquoted number.
            jsonString = "{""code"":" & """" & DpCode & """" & ", " & """" &
                "client" & """" & ":" & """" & DpBaseName & """" & ", " &
                """" & "datetime" & """" & ":" & """" & LastDateTime & """" & ", " &
                """" & "limit" & """" & ":" & RowLimit & "}"
            Application.DoEvents()

            ' ContentLength counts characters while StreamWriter writes UTF-8, so the two match
            ' only when the body is plain ASCII.
            req.ContentLength = jsonString.Length

            Using streamWriter As StreamWriter = New StreamWriter(req.GetRequestStream)
                streamWriter.Write(jsonString)
                streamWriter.Flush()
                streamWriter.Close()
            End Using

            Application.DoEvents()

            ' GetResponse throws a WebException for error statuses such as 404 or 500. In those
            ' cases ReturnCode stays 0, and the catch logs the message.
            res = DirectCast(req.GetResponse, HttpWebResponse)
            GetPostAmazonPhoto.ReturnCode = res.StatusCode
            Application.DoEvents()

            If GetPostAmazonPhoto.ReturnCode = 200 Then
                Using streamReader As StreamReader = New StreamReader(res.GetResponseStream)
                    GetPostAmazonPhoto.JsonStr = streamReader.ReadToEnd
                End Using
            End If
            Application.DoEvents()
            res.Close()
            req.Abort()

        Catch ex As Exception
            PCH("Error GetPostAmazonPhoto! " & vbCrLf & ex.Message)

        End Try


    End Function
    ''' <summary>
    ''' Posts JSON to a method of the shop web service chosen by MyBaseName, or to the copier root
    ''' when IsCopier is set, and returns status and body. IsCopier also swaps the access code sent
    ''' in the code field.
    ''' </summary>
    Public Function GetPostCM(WebClassName As String, WebMetodName As String, WP() As WParam, Optional WebProjectName As String = "telravex", Optional IsCopier As Boolean = False) As WResponce
        GetPostCM.JsonStr = ""
        GetPostCM.ReturnCode = 0
        Dim req As HttpWebRequest
        Dim res As HttpWebResponse
        Dim jsonString As String
        Dim WebPath As String
        Dim cSecret As String
        Dim PathServer As String
        Try

            cSecret = IIf(IsCopier, "<COPIER_SERVICE_CODE>", CmWebServiceCodeMD5)
            ' Maps known base names to fixed subdomain labels; any other base name is used,
            ' lower-cased, as its own label.
            Select Case MyBaseName.ToLower
                Case "copier_new"       ' для тестов
                    PathServer = "test2"
                Case "sylerio_cm"
                    PathServer = "shop1"
                Case "renvato"
                    PathServer = "shop2"
                Case "laserprint"
                    PathServer = "shop3"
                Case "jalnorio2000_cm"
                    PathServer = "shop4"
                Case "cyrovik_cm"
                    PathServer = "shop5"
                Case "c-copy_new"
                    PathServer = "shop6"
                Case Else
                    PathServer = MyBaseName.ToLower
            End Select

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            'тип шифрование с версии перекрыт. Библиотек .Net Framework 4.
            ServicePointManager.Expect100Continue = True
            ' A missing base name, class or method is logged, and the function returns with
            ' ReturnCode 0 without sending anything.
            If MyBaseName.Length = 0 Or WebClassName.Length = 0 Or WebMetodName.Length = 0 Then
                PCH("Error! MyBaseName: " & MyBaseName & "  /  WebClassName: " & WebClassName & "  /   WebMetodName: " & WebMetodName)
                Exit Function
            End If
            WebPath = "https://" & IIf(IsCopier, "copier.example/", PathServer & ".copier.example/") & WebProjectName & "/" & WebClassName & "/" & WebMetodName
            req = DirectCast(WebRequest.Create(WebPath), HttpWebRequest)
            req.ContentType = "application/json"
            req.Method = "POST"
            req.Timeout = 100000
            req.AllowAutoRedirect = True
            req.KeepAlive = False
            req.ProtocolVersion = HttpVersion.Version10
            req.ServicePoint.ConnectionLimit = 1

            ' Example: entries id=5 and name=ConvertTextToPHP("ab") give {"code":"…", "id":5,
            ' "name":"ab"}. A string ParamValue must therefore already be a quoted JSON literal.
            jsonString = "{""code"":" & """" & cSecret & """"
            Dim i As Integer
            For i = 0 To WP.Length - 1
                If Not IsNothing(WP(i).ParamName) Then
                    If WP(i).ParamName.Trim.Length > 0 Then
                        jsonString = jsonString & ", " & """" & WP(i).ParamName.Trim & """" & ":" & WP(i).ParamValue
                    End If
                End If
            Next
            jsonString = jsonString & "}"
            Application.DoEvents()

            ' As in GetPostAmazonPhoto, this length matches the sent bytes only for ASCII bodies;
            ' ConvertTextToPHP keeps text values ASCII.
            req.ContentLength = jsonString.Length

            Using streamWriter As StreamWriter = New StreamWriter(req.GetRequestStream)
                streamWriter.Write(jsonString)
                Application.DoEvents()

                streamWriter.Flush()
                Application.DoEvents()
                streamWriter.Close()
            End Using

            Application.DoEvents()

            res = DirectCast(req.GetResponse, HttpWebResponse)
            GetPostCM.ReturnCode = res.StatusCode
            Application.DoEvents()

            If GetPostCM.ReturnCode = 200 Then
                Using streamReader As StreamReader = New StreamReader(res.GetResponseStream)
                    GetPostCM.JsonStr = streamReader.ReadToEnd
                End Using
            Else
                ' The request body is logged with the access code replaced by asterisks.
                PCH("Error GetPostCM(" & PathServer & "): " & GetPostCM.ReturnCode & vbCrLf &
                    WebClassName & "/" & WebMetodName & vbCrLf &
                    Replace(jsonString, cSecret, "*******************"))
                PCH(GetPostCM.JsonStr)
            End If
            Application.DoEvents()
            res.Close()
            req.Abort()

        Catch ex As Exception
            PCH("Error GetPostCM! (" & PathServer & ") " & WebClassName & "/" & WebMetodName & vbCrLf & WebPath & vbCrLf & ex.Message & vbCrLf & Replace(jsonString, cSecret, "*******************"))

        End Try

    End Function
    ''' <summary>
    ''' Posts JSON to the production server named by DpServerName, signed with DpWebServiceCodeMD5,
    ''' and returns status and body. Parameters are added to the body the same way as in GetPostCM.
    ''' </summary>
    Public Function GetPost(WebClassName As String, WebMetodName As String, WP() As WParam, Optional WebProjectName As String = "telravex", Optional WithoutWebClass As Boolean = False) As WResponce
        GetPost.JsonStr = ""
        GetPost.ReturnCode = 0
        Dim req As HttpWebRequest
        Dim res As HttpWebResponse
        Dim jsonString As String
        Dim WebPath As String

        Try

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            'тип шифрование с версии перекрыт. Библиотек .Net Framework 4.
            ServicePointManager.Expect100Continue = True
            ' WithoutWebClass drops the class segment from the URL and from the validation, so
            ' only DpBaseName and the method name are required.
            If WithoutWebClass Then
                If DpBaseName.Length = 0 Or WebMetodName.Length = 0 Then
                    PCH("Error1! DpBaseName: " & DpBaseName & "  /  WebClassName: " & WebClassName & "  /   WebMetodName: " & WebMetodName)
                    Exit Function
                End If
                WebPath = "https://" & DpServerName & "/" & WebProjectName & "/" & WebMetodName
            Else
                If DpBaseName.Length = 0 Or WebClassName.Length = 0 Or WebMetodName.Length = 0 Then
                    PCH("Error! DpBaseName: " & DpBaseName & "  /  WebClassName: " & WebClassName & "  /   WebMetodName: " & WebMetodName)
                    Exit Function
                End If
                WebPath = "https://" & DpServerName & "/" & WebProjectName & "/" & WebClassName & "/" & WebMetodName
            End If

            req = DirectCast(WebRequest.Create(WebPath), HttpWebRequest)
            req.ContentType = "application/json"
            req.Method = "POST"
            ' The 20-second timeout is shorter than the 100 seconds GetPostCM allows.
            req.Timeout = 20000
            req.AllowAutoRedirect = True
            req.KeepAlive = False
            req.ProtocolVersion = HttpVersion.Version10
            req.ServicePoint.ConnectionLimit = 1

            jsonString = "{""code"":" & """" & DpWebServiceCodeMD5 & """"
            Dim i As Integer
            For i = 0 To WP.Length - 1
                If Not IsNothing(WP(i).ParamName) Then
                    If WP(i).ParamName.Trim.Length > 0 Then
                        jsonString = jsonString & ", " & """" & WP(i).ParamName.Trim & """" & ":" & WP(i).ParamValue
                    End If
                End If
            Next
            jsonString = jsonString & "}"
            Application.DoEvents()

            req.ContentLength = jsonString.Length

            Using streamWriter As StreamWriter = New StreamWriter(req.GetRequestStream)
                streamWriter.Write(jsonString)
                Application.DoEvents()

                streamWriter.Flush()
                Application.DoEvents()
                streamWriter.Close()
            End Using

            Application.DoEvents()

            res = DirectCast(req.GetResponse, HttpWebResponse)
            GetPost.ReturnCode = res.StatusCode
            Application.DoEvents()

            If GetPost.ReturnCode = 200 Then
                Using streamReader As StreamReader = New StreamReader(res.GetResponseStream)
                    GetPost.JsonStr = streamReader.ReadToEnd
                End Using
            End If
            Application.DoEvents()
            res.Close()
            req.Abort()

        Catch ex As Exception
            PCH("Error GetPost! (" & DpBaseName & ") " & WebClassName & "/" & WebMetodName & vbCrLf & ex.Message & vbCrLf & vbCrLf & Replace(jsonString, DpWebServiceCodeMD5, "*******************"))

        End Try

    End Function
    ''' <summary>
    ''' Returns the token at path JsonKey converted to a string, or Nothing when the key is absent.
    ''' A parse error logs the text, and the function returns Nothing.
    ''' </summary>
    Public Function GetFromJson(JsonText As String, JsonKey As String) As String

        Try
            GetFromJson = Newtonsoft.Json.Linq.JObject.Parse(JsonText).SelectToken(JsonKey)
        Catch ex As Exception
            PCH("Error GetFromJson!" & vbCrLf & "Error Parse string: " & JsonText)
        End Try

    End Function
    ''' <summary>
    ''' Removes one pair of surrounding double quotes. Example: "abc" in quotes gives abc. A string
    ''' of just two quotes, or one without quotes at both ends, is returned unchanged.
    ''' </summary>
    Public Function ReplQuotes(JsString As String) As String
        ReplQuotes = JsString
        Dim il As Integer = JsString.Length
        Dim todel As String = Chr(&H22)
        If il > 2 And Left(JsString, 1) = todel And Right(JsString, 1) = todel Then
            ReplQuotes = Mid(JsString, 2, il - 2)
        End If
    End Function
    Public Function ConvertTextToPHP(TextUnicode As String) As String
        Dim settings As JsonSerializerSettings = New JsonSerializerSettings()
        settings.StringEscapeHandling = StringEscapeHandling.EscapeNonAscii
        Return JsonConvert.SerializeObject(TextUnicode, settings)
    End Function
    ''' <summary>
    ''' Asks the update URL for the latest installer and follows redirects. It reads the version
    ''' from the final file name and downloads the file into the program folder when that version is
    ''' newer than the running one.
    ''' </summary>
    Public Function CheckNewVersionHTTP() As Boolean
        Dim Result As Boolean = False
        Dim strResult, strVersImage As String
        Try
            Dim req As WebRequest
            Dim res As HttpWebResponse
            Dim isHttps As Boolean
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            'тип шифрование с версии перекрыт. Библиотек .Net Framework 4.
            req = WebRequest.Create("https://copier.example/d/last_DIS_2019_exe.php")
            req.Credentials = CredentialCache.DefaultCredentials
            res = CType(req.GetResponse(), HttpWebResponse)
            ' The version comes from the final response URI, so a server redirect to the actual
            ' installer file supplies the file name.
            strResult = res.ResponseUri.AbsoluteUri
            isHttps = String.Equals(res.ResponseUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase)
            res.Close()
            Dim iI As Integer
            Dim iL As Long
            iI = InStr(strResult, "/DIS2019_", CompareMethod.Text)
            strVersImage = ""
            ' Proceeds only over HTTPS and only when at least 21 characters follow the marker. It
            ' then takes the 12 digits after "/DIS2019_". Example: 001002003004 is compared as
            ' 1002003004, which matches version 1.2.3.4.
            If isHttps AndAlso iI > 0 And Len(strResult) > iI + 20 Then
                strVersImage = Mid(strResult, iI + 9, 12)
                If IsNumeric(strVersImage) Then
                    ' Packs the running version with the same formula as VersionToLong, so both
                    ' numbers use the same scale.
                    iL = My.Application.Info.Version.Major * 1000000000L + My.Application.Info.Version.Minor * 1000000L + My.Application.Info.Version.Build * 1000L + My.Application.Info.Version.Revision
                    If CType(strVersImage, Long) > iL Then
                        Dim strNewExe As String
                        strNewExe = AppDir() & "DIS2019_new.exe"
                        ' An earlier download is deleted first, so the new file does not mix with
                        ' an older copy.
                        If File.Exists(strNewExe) Then
                            File.Delete(strNewExe)
                            DoWait()
                        End If
                        MsgBoxEx("New version found!", vbInformation, "", 3)

                        My.Computer.Network.DownloadFile(strResult, strNewExe)
                        DoWait()
                        If File.Exists(strNewExe) Then MsgBoxEx("The new version is downloaded successfully! Reload DIS2019." & vbCrLf & strNewExe, vbInformation, "", 3)
                    End If
                End If
            End If

        Catch ex As UriFormatException
            Dim ParamError As String = ex.Message
        Catch ex As WebException
            Dim ParamError As String = ex.Message
        Catch ex As IO.IOException
            Dim ParamError As String = ex.Message
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return Result
    End Function
End Module
