Imports System.Runtime.InteropServices

''' <summary>
''' Zjištění celé UNC cesty.
''' </summary>
''' <remarks>Při přidělení práv nelze používat změněné cesty (na písmena disků, aliasy).</remarks>
Public Module MUncPath

#Region "Private declarations"
    ''' <summary>
    ''' The call returns this when BufferSize is too small and writes the size it needs back into
    ''' BufferSize.
    ''' </summary>
    Private Const ERROR_MORE_DATA As Integer = 234
    Private Enum INFO_LEVEL
        UNIVERSAL_NAME_INFO_LEVEL = 1
        REMOTE_NAME_INFO_LEVEL = 2
    End Enum

    ''' <summary>
    ''' Sequential layout matches the native record of three string pointers that the call writes at
    ''' the start of Buffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure REMOTE_NAME_INFO
        <MarshalAs(UnmanagedType.LPTStr)> Public lpUniversalName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpConnectionName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpRemainingPath As String
    End Structure
    <DllImport("mpr.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function WNetGetUniversalName(<MarshalAs(UnmanagedType.LPTStr)> ByVal lpLocalPath As String, _
                                          ByVal dwInfoLevel As INFO_LEVEL, _
                                          ByVal lpBuffer As IntPtr, _
                                          ByRef lpBufferSize As Integer) As Integer
    End Function
#End Region

#Region "Public functions"
    ''' <summary>
    ''' Zjistit UNC cestu.
    ''' </summary>
    ''' <param name="Path">Lokální cesta.</param>
    ''' <returns>UNC cesta. V případě jakékoliko chyby Nothing (pokud nelze zjistit UNC cestu lze bez problému jen použít vstupní parametr).</returns>
    Public Function GetUncPath(ByVal Path As String) As String
        ' Returns Nothing on any failure, so callers can keep using the path they passed in.
        Dim UniversalName As String = Nothing
        Dim ConnectionName As String = Nothing
        Dim RemainingPath As String = Nothing

        If GetUncPath(Path, UniversalName, ConnectionName, RemainingPath) Then
            Return UniversalName
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Zjistit UNC cestu.
    ''' </summary>
    ''' <param name="Path">Lokální cesta.</param>
    ''' <param name="UniversalName">Vrací UNC cestu (pokud se nezdaří, prázdný řetězec).</param>
    ''' <param name="ConnectionName">Vrací název připojení (pokud se nezdaří, prázdný řetězec).</param>
    ''' <param name="RemainingPath">Vrací zbytek cesty (pokud se nezdaří, prázdný řetězec).</param>
    ''' <returns>Pokud vrací True, je návratová hodnota UniversalName. False-v proměnných jsou prázdné řetězce (nepodařilo se zjistit UNC cestu).</returns>
    Public Function GetUncPath(ByVal Path As String, _
                               ByRef UniversalName As String, _
                               ByRef ConnectionName As String, _
                               ByRef RemainingPath As String) As Boolean
        Dim ReturnCode As Integer
        Dim Buffer As IntPtr
        Dim BufferSize As Integer
        Dim Tries As Integer = 0

        ' Outputs start empty so that every failure path leaves "" in them, as the contract above
        ' says.
        UniversalName = ""
        ConnectionName = ""
        RemainingPath = ""

        ' Forty bytes is only a first guess; a larger need comes back through ERROR_MORE_DATA with
        ' the required size.
        BufferSize = 40
        Buffer = Marshal.AllocHGlobal(BufferSize)

        ReturnCode = WNetGetUniversalName(Path, INFO_LEVEL.REMOTE_NAME_INFO_LEVEL, Buffer, BufferSize)

        ' The loop ends on success, on any other return code, or when the retries run out.
        Do While True
            Select Case ReturnCode

                Case 0%
                    ' The strings are read into managed fields here, before the buffer is freed
                    ' below.
                    Dim ri As REMOTE_NAME_INFO = _
                    DirectCast(Marshal.PtrToStructure _
                 (Buffer, GetType(REMOTE_NAME_INFO)), REMOTE_NAME_INFO)
                    UniversalName = ri.lpUniversalName
                    ConnectionName = ri.lpConnectionName
                    RemainingPath = ri.lpRemainingPath
                    GetUncPath = True
                    Exit Do

                Case ERROR_MORE_DATA
                    ' Tries goes from 0 to 4, so there are at most five calls in all: the first
                    ' one plus four retries with the size the call asked for.
                    If Tries > 3 Then
                        GetUncPath = False
                        Exit Do
                    End If
                    Tries += 1
                    Marshal.FreeHGlobal(Buffer)
                    Buffer = Marshal.AllocHGlobal(BufferSize)
                    ReturnCode = WNetGetUniversalName(Path, INFO_LEVEL.REMOTE_NAME_INFO_LEVEL, Buffer, BufferSize)
                Case Else
                    GetUncPath = False
                    Exit Do
            End Select
        Loop

        ' This is the only free, and it covers every exit from the loop, including the one after
        ' the last reallocation.
        Marshal.FreeHGlobal(Buffer)
    End Function

#End Region

End Module
