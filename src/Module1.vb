' Lists, dials and hangs up Windows dial-up connections from the command line, choosing the action
' from the first argument. Main always writes one result line: "1" or "1,..." on success, or "0,"
' followed by a message on failure. Listing goes through EnumEntries, which has RasEnumEntries
' fill unmanaged memory and copies the entries into managed structures. ListarConexiones joins
' their names, and existe searches that list. Dialling and hanging up go through WinINet and share
' the connection number in mlConnection. Each run is a separate process, so /c prints that number
' and a later /d run passes it back.
Imports System.Runtime.InteropServices

Module Module1

    ''' <summary>
    ''' Buffer lengths in characters. The structures below add one to each length to leave room for
    ''' the terminating null.
    ''' </summary>
    Private Const RAS_MaxEntryName As Int32 = 256
    Private Const RAS_MaxPhoneNumber As Int32 = 128
    Private Const UNLEN As Int32 = 256
    Private Const PWLEN As Int32 = 256
    Private Const DNLEN As Int32 = 15
    Private Const MAX_PATH As Int32 = 260
    Private Const RAS_MaxDeviceType As Int32 = 16
    Private Const RAS_MaxDeviceName As Int32 = 128
    Private Const RAS_MaxCallbackNumber As Int32 = RAS_MaxPhoneNumber
    ''' <summary>
    ''' RAS returns this code when the buffer cannot hold every entry, and it then writes the number
    ''' of bytes needed into lpCb.
    ''' </summary>
    Private Const ERROR_BUFFER_TOO_SMALL As Int32 = 603

    ''' <summary>
    ''' With sequential layout, each ByValTStr field is stored inline as a fixed-length character
    ''' array. CharSet Auto makes the strings Unicode, which matches the wide export that Declare
    ''' Auto binds to.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure RASENTRYNAME95
        Public dwSize As Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxEntryName + 1)> _
        Public szEntryName As String
        Public dwFlags As Int32       ' v Windows 95
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH + 1)> _
        Public szPhonebookPath As String        ' v Windows 95
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure RASDIALPARAMS
        Public dwSize As Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxEntryName + 1)> _
        Public szEntryName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxPhoneNumber + 1)> _
        Public szPhoneNumber As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxCallbackNumber + 1)> _
        Public szCallbackNumber As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=UNLEN + 1)> _
        Public szUserName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=PWLEN + 1)> _
        Public szPassword As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=DNLEN + 1)> _
        Public szDomain As String
    End Structure

    Public Delegate Function myrasdialfunc(
       ByVal unMsg As Int32,
       ByVal rasconnstate As Int32,
       ByVal dwError As Int32) As Int32


#Region "rasapi32.dll"

    ''' <summary>
    ''' Passing Nothing for lpszPhonebook enumerates the default phonebook. The reserved first
    ''' argument must be null.
    ''' </summary>
    Private Declare Auto Function RasEnumEntries Lib "rasapi32.dll" (
          <MarshalAs(UnmanagedType.LPTStr)> ByVal lpStrNull As String,
          <MarshalAs(UnmanagedType.LPTStr)> ByVal lpszPhonebook As String,
           ByVal lpRasEntryName As IntPtr,
          ByRef lpCb As Int32,
          ByRef lpCEntries As Int32) As Int32

#End Region

#Region "Wininet.dll"

    ''' <summary>
    ''' InternetDial fills this in and InternetHangUp reads it. Zero means no connection is held.
    ''' </summary>
    Private mlConnection As Int32

    Private Declare Function InternetHangUp Lib "Wininet.dll" (
          ByVal lpdwConnection As Int32,
          ByVal dwReserved As Int32) As Int32

    Private Declare Function InternetDial Lib "Wininet.dll" (
          ByVal hwndParent As IntPtr,
          ByVal lpszConnectoid As String,
          ByVal dwFlags As Int32,
          ByRef lpdwConnection As Int32,
          ByVal dwReserved As Int32) As Int32

    ''' <summary>
    ''' Bit flags for InternetDial's dwFlags argument.
    ''' </summary>
    Private Enum DialUpOptions
        INTERNET_DIAL_UNATTENDED = &H8000
        INTERNET_DIAL_SHOW_OFFLINE = &H4000
        INTERNET_DIAL_FORCE_PROMPT = &H2000
    End Enum

#End Region

#Region "Rutinas de accesos a los métodos privados"

    ''' <summary>
    ''' On success the array holds one more element than there are entries, and the last element is
    ''' left empty. If the call fails or finds no entries, the caller gets Nothing.
    ''' </summary>
    Sub EnumEntries(ByRef mincoming() As RASENTRYNAME95)

        Dim mtempentries() As RASENTRYNAME95
        Dim mlentries As Int32
        Dim mlsize As Int32 = Marshal.SizeOf(GetType(RASENTRYNAME95))

        Dim mlcb As Int32 = mlsize
        Dim mlptrBuffer As IntPtr = Marshal.AllocHGlobal(mlsize)


        ' dwSize at offset zero tells RAS which structure layout the caller uses, and the call is
        ' rejected without it.
        Marshal.WriteInt32(mlptrBuffer, mlsize)
        ' The first buffer holds exactly one structure, so with two or more entries RAS returns
        ' 603 and puts the required byte count in mlcb.
        Dim mlresult As Int32 = RasEnumEntries(Nothing, Nothing, mlptrBuffer, mlcb, mlentries)

        'If the caller's buffer is too small...
        If mlresult = ERROR_BUFFER_TOO_SMALL Then
            'Grow the buffer to the size the function asked for.
            mlptrBuffer = Marshal.ReAllocHGlobal(mlptrBuffer, CType(mlcb, IntPtr))
            ' The first structure's dwSize is written again so the grown buffer still carries the
            ' size RAS checks.
            Marshal.WriteInt32(mlptrBuffer, mlsize)

            'Repeat the call with the new buffer size.
            mlresult = RasEnumEntries(Nothing, Nothing, mlptrBuffer, mlcb, mlentries)
        End If

        ' move results to RASENTRYNAME array if successful.
        If mlresult = 0 And mlentries > 0 Then
            ' ReDim takes an upper bound, so this creates mlentries + 1 elements. For example, 3
            ' entries give indices 0 to 3, and index 3 keeps default values; ListarConexiones
            ' relies on this.
            ReDim mtempentries(mlentries)

            ' Read all entries into the mtempentries array.
            Dim ptr As IntPtr = mlptrBuffer

            For i As Int32 = 0 To mlentries - 1
                mtempentries(i) = DirectCast(Marshal.PtrToStructure(ptr, GetType(RASENTRYNAME95)), RASENTRYNAME95)
                ' RAS returns the entries as a contiguous array, so the next structure begins
                ' mlsize bytes further on.
                ptr = New IntPtr(ptr.ToInt64() + mlsize)
            Next i

        End If

        ' Clean up
        Marshal.FreeHGlobal(mlptrBuffer)
        ' mtempentries is still Nothing when the call failed or found no entries, so the caller's
        ' array is replaced by Nothing.
        mincoming = mtempentries

    End Sub

    ''' <summary>
    ''' Dials without a parent window and with the unattended flag. InternetDial returns 0 on
    ''' success and writes the connection number into mlConnection, which Main then prints.
    ''' </summary>
    Function Conectar(ByVal Entry As String) As Int32

        Return InternetDial(Nothing, Entry, DialUpOptions.INTERNET_DIAL_UNATTENDED, mlConnection, 0)

    End Function

    ''' <summary>
    ''' When mlConnection is 0 the result is never assigned, so the function returns 0 and Main
    ''' reports success. mlConnection is cleared only after a successful hang-up, so a failed
    ''' attempt keeps the number.
    ''' </summary>
    Function Desconectar() As Int64

        If Not mlConnection = 0 Then

            Desconectar = InternetHangUp(mlConnection, 0)

            'Devolvemos el valor a 0
            If Desconectar = 0 Then
                mlConnection = 0
            End If

        End If

    End Function

    Private Function ListarConexiones() As String

        ' The starting size does not matter, because EnumEntries replaces the whole array through
        ' its ByRef parameter.
        Dim mtEntries(RAS_MaxEntryName - 1) As RASENTRYNAME95
        Dim contador As Int32
        EnumEntries(mtEntries)

        Dim miconexiones As String = ""
        If mtEntries IsNot Nothing Then
            ' The loop stops at Length - 2 to skip the trailing empty element. For names A, B and
            ' C the array has 4 elements, the loop covers indices 0 to 2, and the result is
            ' "A,B,C" with no comma after the last name.
            For contador = 0 To mtEntries.Length - 2 Step 1
                miconexiones += mtEntries(contador).szEntryName
                If Not contador = mtEntries.Length - 2 Then
                    miconexiones += ","
                End If
            Next
        End If

        Return miconexiones
    End Function

    ''' <summary>
    ''' Returns the name's position in the comma-separated list, or -1 if it is absent. If a name
    ''' appears more than once, the last position wins, because the loop never stops early.
    ''' </summary>
    Private Function existe(ByVal nombre As String) As Int32
        Dim miconexiones As String = ListarConexiones()
        Dim i As Int32
        Dim x As Int32
        Dim cadenas() As String = miconexiones.Split(",")
        Dim encontrado As Boolean

        i = -1
        encontrado = False
        For x = 0 To cadenas.Length - 1 Step 1

            If cadenas(x) = nombre Then
                encontrado = True
                i = x
            End If

        Next

        If encontrado Then
            existe = i
        Else
            existe = -1
        End If
    End Function

    ''' <summary>
    ''' Prints usage text that describes the switches and the result lines Main writes.
    ''' </summary>
    Private Sub ayuda()
        Console.WriteLine("")
        Console.WriteLine("---------------------------------------------------------------------------")
        Console.WriteLine("AYUDA DEL COMANDO 'RAS_DOS'.")
        Console.WriteLine("     Descripción: comando de control de las conexiones de red.")
        Console.WriteLine("     Parámetros:")
        Console.WriteLine("     - /l: muestra un listado de las conexiones de acceso telefónico del sistema, separados por comas.")
        Console.WriteLine("     - /c nombre: abre el cuadro de dialogo del sistema para conectar con la conexión que indique el parámetro 'nombre'. ")
        Console.WriteLine("             Con este parámetro el comando devuelve:")
        Console.WriteLine("             * '1,id_conexión' si la conexión se ha realizado correctamente,")
        Console.WriteLine("             * '1,0' si la conexión ya está activa ó")
        Console.WriteLine("             * '0,mensaje de error' si ha ocurrido algún error durante el intento de la conexión.")
        Console.WriteLine("     - /d id_conexión: desconecta la conexión de red que está identificada por el número que se indica en el parámetro 'id_conexión'")
        Console.WriteLine("             Con este parámetro el comando devuelve:")
        Console.WriteLine("             * '1' si la desconexión se ha realizado correctamente,")
        Console.WriteLine("             * '0,mensaje de error' si ha ocurrido algún error durante el intento de la conexión.")
        Console.WriteLine("     - /h: muestra la ayuda del comando.")
        Console.WriteLine("---------------------------------------------------------------------------")
        Console.WriteLine("")

    End Sub

#End Region

    ''' <summary>
    ''' Only the first argument selects the action. /c and /d need exactly two arguments; any other
    ''' count produces the missing-name or missing-id message.
    ''' </summary>
    Sub Main()
        If My.Application.CommandLineArgs.Count <> 0 Then
            If My.Application.CommandLineArgs(0) = "/l" Then
                Console.WriteLine(ListarConexiones)
            ElseIf My.Application.CommandLineArgs(0) = "/c" Then
                If My.Application.CommandLineArgs.Count = 2 Then
                    Dim strconex As String = My.Application.CommandLineArgs(1)
                    ' Checking that the entry exists first gives an unknown name its own message
                    ' instead of a dial failure.
                    Dim possconex As Int32 = existe(strconex)
                    If possconex <> -1 Then
                        Dim mlResult As Int32
                        Try
                            mlResult = Conectar(strconex)
                            If mlResult <> 0 Then
                                Console.WriteLine("0,Error: No se ha podido realizar la conexión")
                            Else
                                ' Printing the connection number lets a later /d run hang up this
                                ' connection.
                                Console.WriteLine("1," + mlConnection.ToString)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("0,Error: No se ha podido realizar la conexión")
                        End Try

                    Else
                        Console.WriteLine("0,Error: No existe una conexión con ese nombre")
                    End If
                Else
                    Console.WriteLine("0,Error: Falta el nombre de la conexión")
                End If
            ElseIf My.Application.CommandLineArgs(0) = "/d" Then
                If My.Application.CommandLineArgs.Count = 2 Then
                    Try
                        ' CType throws on non-numeric or out-of-range text, and the Catch below
                        ' reports that as a bad id.
                        mlConnection = CType(My.Application.CommandLineArgs(1), Int32)
                        If Desconectar() <> 0 Then
                            Console.WriteLine("0,Error: No se ha podido realizar la desconexión")
                        Else
                            Console.WriteLine("1")
                        End If
                    Catch ex As Exception
                        Console.WriteLine("0,Error: El id de la conexión no es correcto")
                    End Try
                Else
                    Console.WriteLine("0,Error: Falta el id de la conexión")
                End If
            ElseIf My.Application.CommandLineArgs(0) = "/h" Then
                ayuda()
            Else
                Console.WriteLine("0,Error: No se reconoce el parámetro")
            End If
        Else
            Console.WriteLine("0,Error: No se encuentra ningún parámetro")
        End If

    End Sub

End Module
