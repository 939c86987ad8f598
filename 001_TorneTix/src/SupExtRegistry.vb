Imports Microsoft.Win32

Public Module SupExtRegistry
    ''' <summary>
    ''' The value kept under HKEY_CURRENT_USER\Software\App\Key, turned to the type of the default; the default when
    ''' there is none or it does not convert.
    ''' </summary>
    Public Function RegGetValue(ByVal AppNam As String, ByVal KeyNam As String, ByVal ValNam As String, ByVal DefVal As Object) As Object
        Using RegKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\" & AppNam & "\" & KeyNam)
            If RegKey Is Nothing Then Return DefVal
            Dim RegVal As Object = RegKey.GetValue(ValNam)
            If RegVal Is Nothing Or DefVal Is Nothing Then Return IIf(RegVal Is Nothing, DefVal, RegVal)
            Try
                Return Convert.ChangeType(RegVal, DefVal.GetType, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return DefVal
            End Try
        End Using
    End Function

    ''' <summary>Keeps the value (as invariant text) under HKEY_CURRENT_USER\Software\App\Key.</summary>
    Public Sub RegPutValue(ByVal AppNam As String, ByVal KeyNam As String, ByVal ValNam As String, ByVal NewVal As Object)
        Using RegKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\" & AppNam & "\" & KeyNam)
            RegKey.SetValue(ValNam, Convert.ToString(NewVal, Globalization.CultureInfo.InvariantCulture))
        End Using
    End Sub
End Module
