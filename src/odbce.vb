''' <summary>
''' Binds native ODBC functions from ODBC32 with their numeric constants and uses them to test
''' whether a connection to the data source named in OdbcDSName can be opened. Connect allocates an
''' environment handle, then a connection handle on it, connects, disconnects at once, and frees the
''' handles in reverse order. Any step that does not succeed skips the later steps but still reaches
''' the frees. On SQL_ERROR from the connect call, OdbcError gathers the driver's diagnostic records
''' and cleans them with OdbcTrim. It shows the text through Uwaga and returns a copy passed through
''' ColorLabel.UsunFormatowanie.
''' </summary>
Friend Module odbce
    Private Const OdbcDSName As String = "Visual FoxPro Tables"


    Enum OdbcReturn As Short
        SQL_SUCCESS = 0
        SQL_SUCCESS_WITH_INFO = 1
        SQL_INVALID_HANDLE = -2
        SQL_ERROR = -1
        SQL_NO_DATA = 100
        SQL_STILL_EXECUTING = 2
        SQL_NEED_DATA = 99
    End Enum

    Enum OdbcHandleType As Short
        SQL_HANDLE_ENV = 1
        SQL_HANDLE_DBC = 2
        SQL_HANDLE_STMT = 3
        SQL_HANDLE_DESC = 4
    End Enum

    Enum OdbcEnvAttr As Short
        SQL_ATTR_ODBC_VERSION = 200
        SQL_ATTR_CONNECTION_POOLING = 201
        SQL_ATTR_CP_MATCH = 202

        SQL_OV_ODBC2 = 2
        SQL_OV_ODBC3 = 3
    End Enum


    Enum OdbcShortFlags As Short
        SQL_NTS = -3    'Lenght of string is determined by looking for termination character.
    End Enum

    Enum OdbcConnAttr As Short
        SQL_ACCESS_MODE = 101
        SQL_AUTOCOMMIT = 102
        SQL_LOGIN_TIMEOUT = 103
        SQL_OPT_TRACE = 104
        SQL_OPT_TRACEFILE = 105
        SQL_TRANSLATE_DLL = 106
        SQL_TRANSLATE_OPTION = 107
        SQL_TXN_ISOLATION = 108
        SQL_CURRENT_QUALIFIER = 109
        SQL_ODBC_CURSORS = 110
        SQL_QUIET_MODE = 111
        SQL_PACKET_SIZE = 112

        SQL_ATTR_ACCESS_MODE = 101
        SQL_ATTR_AUTOCOMMIT = 102
        SQL_ATTR_CONNECTION_TIMEOUT = 113
        SQL_ATTR_CURRENT_CATALOG = 109
        SQL_ATTR_DISCONNECT_BEHAVIOR = 114
        SQL_ATTR_ENLIST_IN_DTC = 1207
        SQL_ATTR_ENLIST_IN_XA = 1208
        SQL_ATTR_LOGIN_TIMEOUT = 103
        SQL_ATTR_ODBC_CURSORS = 110
        SQL_ATTR_PACKET_SIZE = 112
        SQL_ATTR_QUIET_MODE = 111
        SQL_ATTR_TRACE = 104
        SQL_ATTR_TRACEFILE = 105
        SQL_ATTR_TRANSLATE_LIB = 106
        SQL_ATTR_TRANSLATE_OPTION = 107
        SQL_ATTR_TXN_ISOLATION = 108

        SQL_ATTR_CONNECTION_DEAD = 1209 ' GetConnectAttr only
        SQL_ATTR_ANSI_APP = 115
    End Enum


    Declare Function SQLAllocHandle Lib "ODBC32" Alias "SQLAllocHandle"  _
                    (ByVal ht As OdbcHandleType, _
                    ByVal hdbc As IntPtr, _
                    ByRef hstmt As IntPtr) As OdbcReturn

    Declare Sub SQLFreeHandle Lib "ODBC32" Alias "SQLFreeHandle"  _
                    (ByVal ht As OdbcHandleType, _
                    ByVal henv As IntPtr)


    Declare Function SQLSetEnvAttrInt Lib "ODBC32" Alias "SQLSetEnvAttr"  _
                    (ByVal EnvironmentHandle As IntPtr,
                    ByVal Attribute As Short,
                    ByVal Value As Integer,
                    ByVal StringLength As Short) As OdbcReturn

    Declare Function SQLSetEnvAttrStr Lib "ODBC32" Alias "SQLSetEnvAttr"  _
                    (ByVal EnvironmentHandle As IntPtr,
                    ByVal Attribute As Short,
                    ByVal Value As String,
                    ByVal StringLength As Short) As OdbcReturn

    Declare Function SQLSetConnectAttrInt Lib "ODBC32" Alias "SQLSetConnectAttr"  _
                    (ByVal ConnectionHandle As IntPtr,
                    ByVal Attribute As Short,
                    ByVal ValuePtr As Integer,
                    ByVal StringLength As Short) As OdbcReturn

    Declare Function SQLConnect Lib "ODBC32" Alias "SQLConnect"  _
                    (ByVal ConnectionHandle As IntPtr,
                    ByVal ServerName As String,
                    ByVal NameLength1 As Short,
                    ByVal UserName As String,
                    ByVal NameLength2 As Short,
                    ByVal Authentication As String,
                    ByVal NameLength3 As Short) As OdbcReturn

    Declare Function SQLDisconnect Lib "ODBC32" Alias "SQLDisconnect"  _
                    (ByVal ConnectionHandle As IntPtr) As OdbcReturn

    Declare Function SQLGetDiagRec Lib "ODBC32" Alias "SQLGetDiagRec"  _
                    (ByVal HandleType As Short,
                    ByVal Handle As IntPtr,
                    ByVal RecNumber As Short,
                    ByVal Sqlstate As String,
                    ByRef NativeErrorPtr As Integer,
                    ByVal MessageText As String,
                    ByVal BufferLength As Short,
                    ByRef TextLengthPtr As Short) As OdbcReturn


    ''' <summary>
    ''' Returns True only when SQLConnect succeeds, otherwise the default False, and never leaves
    ''' the connection open, so it is a reachability check rather than a way to get a usable handle.
    ''' </summary>
    Function Connect() As Boolean
        Dim lenv As IntPtr,
            lhdbc As IntPtr,
            lret As OdbcReturn

        ' Each call counts as successful on SQL_SUCCESS or SQL_SUCCESS_WITH_INFO, so a connect
        ' that only produces warnings still returns True.
        lret = SQLAllocHandle(OdbcHandleType.SQL_HANDLE_ENV, IntPtr.Zero, lenv)
        If lret = OdbcReturn.SQL_SUCCESS Or lret = OdbcReturn.SQL_SUCCESS_WITH_INFO Then
            ' ODBC requires the version attribute on an environment before a connection handle can
            ' be allocated on it, so this must precede the SQL_HANDLE_DBC allocation.
            lret = SQLSetEnvAttrInt(lenv, odbce.OdbcEnvAttr.SQL_ATTR_ODBC_VERSION, OdbcEnvAttr.SQL_OV_ODBC3, 0)
            If lret = OdbcReturn.SQL_SUCCESS Or lret = OdbcReturn.SQL_SUCCESS_WITH_INFO Then
                lret = SQLAllocHandle(OdbcHandleType.SQL_HANDLE_DBC, lenv, lhdbc)
                If lret = OdbcReturn.SQL_SUCCESS Or lret = OdbcReturn.SQL_SUCCESS_WITH_INFO Then
                    ' Caps the login wait at 5 seconds. Its result is not tested, because lret is
                    ' overwritten by the SQLConnect call.
                    lret = SQLSetConnectAttrInt(lhdbc, OdbcConnAttr.SQL_LOGIN_TIMEOUT, 5, 0)

                    Dim zrodlo_danych As String
                    zrodlo_danych = FoxConnStr("m:\bazy")
                    zrodlo_danych = OdbcDSName

                    ' SQL_NTS tells the driver manager to find each string's length itself. User
                    ' name and password are passed empty.
                    lret = SQLConnect(lhdbc, zrodlo_danych, OdbcShortFlags.SQL_NTS, "", OdbcShortFlags.SQL_NTS, "", OdbcShortFlags.SQL_NTS)
                    If lret = OdbcReturn.SQL_SUCCESS Or lret = OdbcReturn.SQL_SUCCESS_WITH_INFO Then
                        ' Connected; a connected handle must be disconnected before it is freed.
                        Connect = True
                        SQLDisconnect(lhdbc)
                    ElseIf lret = OdbcReturn.SQL_ERROR Then
                        ' Only SQL_ERROR produces a message; other failure codes such as
                        ' SQL_INVALID_HANDLE just leave the result False.
                        OdbcError(OdbcHandleType.SQL_HANDLE_DBC, lhdbc)
                    End If
                End If
                ' The connection handle is freed before the environment it was allocated on, as
                ' ODBC requires.
                SQLFreeHandle(OdbcHandleType.SQL_HANDLE_DBC, lhdbc)
            End If
        End If
        SQLFreeHandle(OdbcHandleType.SQL_HANDLE_ENV, lenv)
    End Function


    ''' <summary>
    ''' Drops trailing spaces and NUL characters left in a space-filled native buffer; inner NULs
    ''' stay. Example: "HY000" &amp; Chr(0) &amp; "   " gives "HY000"; an empty or all-space string
    ''' gives "".
    ''' </summary>
    Function OdbcTrim(ByVal s_ As String) As String
        Dim i As Integer
        i = s_.Length - 1
        ' AndAlso stops the scan before s_(-1) is read when every character is removed.
        Do While i >= 0 AndAlso (s_(i) = " " Or Asc(s_(i)) = 0)
            i -= 1
        Loop
        Return s_.Substring(0, i + 1)
    End Function

    ''' <summary>
    ''' Builds a message from up to 100 diagnostic records, stopping at the first call that does not
    ''' succeed, as when the records run out.
    ''' </summary>
    Function OdbcError(ByVal htype_ As OdbcHandleType, ByVal h_ As IntPtr) As String
        Dim rec As Short,
            lret As OdbcReturn,
            ires As Integer, i As Short,
            sstate, smsg, str As String

        sstate = Space(255)
        smsg = Space(255)
        str = ""

        For rec = 1 To 100
            ' 250 is passed as the message buffer length, inside the 255 characters smsg was
            ' filled with.
            lret = SQLGetDiagRec(OdbcHandleType.SQL_HANDLE_DBC, h_, rec, sstate, ires, smsg, 250, i)
            sstate = OdbcTrim(sstate)
            If lret = OdbcReturn.SQL_SUCCESS Or lret = OdbcReturn.SQL_SUCCESS_WITH_INFO Then
                ' Records are joined with a leading "|" each. For example, states 08001 and IM002
                ' with texts A and B give "|08001: A|IM002: B".
                str &= "|"
                If sstate > "" Then str &= sstate & ": "
                str &= OdbcTrim(smsg)
            Else
                Exit For
            End If
        Next rec
        If str > "" Then
            ' The header and a further "|" are put in front, so the header is followed by "||"
            ' before the first record.
            str = "Wystąpił błąd ODBC podczas połączenia z danymi FoxPro:^W[8]" & "|" & str
        Else
            str = "Wystąpił nieznany błąd ODBC podczas połączenia z danymi FoxPro."
        End If
        ' The message is shown here, even though Connect ignores the value returned below.
        Uwaga(str)

        Return ColorLabel.UsunFormatowanie(str)
    End Function


End Module
