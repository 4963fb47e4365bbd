' Stand-in for the editor's kernel (the host program, not rebuilt here): the kernel, its objects, the
' page and the licence, with only what the library calls.
Namespace LMHypKernelWrp11
    Public Class CLMKernel
        Public ScnPath As String = ""
        Public HTMLName As String = ""
        Public Language As String = "en"
        Public IsMobile As Boolean = False
        Public PageObjectName As String = ""
        Public Switches As New Dictionary(Of String, Integer)
        Public Objects As New Dictionary(Of String, Object)

        ' The host redraws the object named; change is "Property", "Size" or "FloatingBoxes"
        Public Event Reflected(ByVal change As String, ByVal objectName As String)

        Public Function GetAppSwitch(ByVal section As String, ByVal key As String, ByVal defaultValue As Integer) As Integer
            If Switches.ContainsKey(section & "/" & key) Then
                Return Switches(section & "/" & key)
            End If
            Return defaultValue
        End Function

        Public Function isjQueryMobileVersion() As Boolean
            Return IsMobile
        End Function

        Public Sub GetCurrentHTMLName(ByRef name As String)
            name = HTMLName
        End Sub

        Public Sub GetAppliactionLanguage(ByRef lang As String)
            lang = Language
        End Sub

        Public Function GetPageObjectName() As String
            Return PageObjectName
        End Function

        Public Sub GetObjectFromName(ByVal name As String, ByRef obj As Object)
            obj = Objects(name)
        End Sub

        Public Function GetLicence() As LMHypAppWRP11.CLMLicence
            Return New LMHypAppWRP11.CLMLicence
        End Function

        Public Sub ReflectPropertyChange(ByVal name As String)
            RaiseEvent Reflected("Property", name)
        End Sub

        Public Sub ReflectSizeChange(ByVal name As String)
            RaiseEvent Reflected("Size", name)
        End Sub

        Public Sub PlaceFloatingBoxs()
            RaiseEvent Reflected("FloatingBoxes", "")
        End Sub
    End Class

    Public Class CLMObject
        Public objectname As String = ""
        Public w As Integer
        Public h As Integer
        Public Kernel As CLMKernel

        Public Sub GetKernel(ByRef kernel As CLMKernel)
            kernel = Me.Kernel
        End Sub
    End Class
End Namespace

Namespace LMHypPageWRP11
    Public Class CLMPage
        Public WebResLang As String = ""
    End Class
End Namespace

Namespace LMHypAppWRP11
    ' No licence is installed here: the stand-in is never valid.
    Public Class CLMLicence
        Public Function IsValid(ByVal mode As Integer) As Boolean
            Return False
        End Function

        Public Function GetSerialNumber() As String
            Return ""
        End Function

        Public Function GetActivationKey() As String
            Return ""
        End Function
    End Class
End Namespace
