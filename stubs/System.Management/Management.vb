' Stand-in for WMI (System.Management), which Mono does not implement. It holds only the members
' that FormMain calls and answers the two queries it makes from this machine's /sys.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Global.System.Management
    Public Class ManagementObject
        Friend ReadOnly Values As New Dictionary(Of String, Object)
        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                ' A name that was never set throws KeyNotFoundException in this stub, whereas the
                ' WMI indexer throws ManagementException for an unknown property.
                Return Values(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObjectCollection
        Friend ReadOnly Items As New List(Of ManagementObject)
        Public Function GetEnumerator() As ManagementObjectEnumerator
            Return New ManagementObjectEnumerator(Items.GetEnumerator())
        End Function

        Public Class ManagementObjectEnumerator
            Implements IDisposable
            Private Inner As List(Of ManagementObject).Enumerator
            Friend Sub New(inner As List(Of ManagementObject).Enumerator)
                Me.Inner = inner
            End Sub
            Public Function MoveNext() As Boolean
                Return Inner.MoveNext()
            End Function
            Public ReadOnly Property Current As ManagementObject
                Get
                    Return Inner.Current
                End Get
            End Property
            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class

    ''' <summary>Win32_ComputerSystem: one object with Manufacturer and Model from /sys/class/dmi/id.</summary>
    Public Class ManagementClass
        Private ReadOnly Path As String
        Public Sub New(path As String)
            Me.Path = path
        End Sub
        Public Function GetInstances() As ManagementObjectCollection
            Dim Result As New ManagementObjectCollection
            ' Any class other than Win32_ComputerSystem yields an empty collection here, whereas
            ' WMI returns the instances of whatever class is named.
            If Path = "Win32_ComputerSystem" Then
                Dim Computer As New ManagementObject
                Computer.Values("Manufacturer") = ReadSys("/sys/class/dmi/id/sys_vendor")
                Computer.Values("Model") = ReadSys("/sys/class/dmi/id/product_name")
                Result.Items.Add(Computer)
            End If
            Return Result
        End Function
        Private Shared Function ReadSys(file As String) As String
            Try
                Return IO.File.ReadAllText(file).Trim()
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Win32_PnPEntity WHERE Caption LIKE '%(port)%': the serial device of that port, from
    ''' /sys/class/tty/NAME/device, for the port as named or the device it links to. A port with no
    ''' device (a pty) gives none.
    ''' </summary>
    Public Class ManagementObjectSearcher
        Implements IDisposable
        Private ReadOnly Query As String
        Public Sub New(queryString As String)
            Query = queryString
        End Sub

        <DllImport("libc")>
        Private Shared Function realpath(path As String, resolved As IntPtr) As IntPtr
        End Function
        <DllImport("libc")>
        Private Shared Sub free(ptr As IntPtr)
        End Sub
        Private Shared Function RealPathOf(path As String) As String
            Dim Ptr As IntPtr = realpath(path, IntPtr.Zero)
            If Ptr = IntPtr.Zero Then Return Nothing
            Dim Result As String = Marshal.PtrToStringAnsi(Ptr)
            free(Ptr)
            Return Result
        End Function

        Public Function [Get]() As ManagementObjectCollection
            Dim Result As New ManagementObjectCollection
            Dim Found As Match = Regex.Match(Query, "FROM Win32_PnPEntity WHERE Caption LIKE '%\((.*)\)%'")
            ' A query not of this one shape gives an empty collection in this stub, unlike WMI,
            ' which evaluates any WQL query.
            If Not Found.Success Then Return Result
            Dim Port As String = Found.Groups(1).Value
            For Each Name In {IO.Path.GetFileName(Port), IO.Path.GetFileName(RealPathOf(Port))}
                Dim Device As String = RealPathOf("/sys/class/tty/" + Name + "/device")
                If Device Is Nothing Then Continue For
                Dim Bus As String = IO.Path.GetFileName(RealPathOf(Device + "/subsystem"))
                Dim Entity As New ManagementObject
                Entity.Values("Caption") = IO.Path.GetFileName(Device) + " (" + Port + ")"
                If Device.Contains("/usb") Then
                    Entity.Values("DeviceID") = "USB\" + Device
                ElseIf Bus = "pnp" OrElse Bus = "acpi" Then
                    Entity.Values("DeviceID") = "ACPI\" + Device
                Else
                    Entity.Values("DeviceID") = Device
                End If
                Result.Items.Add(Entity)
                Exit For
            Next
            Return Result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
