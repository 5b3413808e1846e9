' Stand-in for the maker's framework (IXVINOR_SBOClass): the base class of an extension, with the
' client, company and ADO connection that the host handed to SBOTools.
Namespace IXVINOR_SBOClass
    Public MustInherit Class clsExtensionBase
        Public LastErrorCode As Integer
        Public LastErrorDesc As String = ""
        Public LasrErrorSource As String = ""
        Protected Overridable ReadOnly Property sboapp As SAPbouiCOM.Application
            Get
                Return SBOTools.SboApp
            End Get
        End Property
        Protected ReadOnly Property sbocomp As SAPbobsCOM.Company
            Get
                Return SBOTools.SboCompany
            End Get
        End Property
        Protected ReadOnly Property sboforms As SAPbouiCOM.Forms
            Get
                Return sboapp.Forms
            End Get
        End Property
        Protected ReadOnly Property adocnSBO As AdoConnection
            Get
                Return SBOTools.ADO.ADOcnSBO
            End Get
        End Property
        ''' <summary>Creates what the extension needs in the company database; False with LastError* on failure.</summary>
        Public Overridable Function CheckInstall(ByRef Modif As Boolean) As Boolean
            Return True
        End Function
        ''' <summary>Adds the extension's form types to the client's event filters.</summary>
        Public Overridable Function LoadFilter() As Boolean
            Return True
        End Function
        ''' <summary>A file shipped beside the extension's DLL.</summary>
        Protected Function FilePath(FileName As String) As String
            Return IO.Path.Combine(IO.Path.GetDirectoryName(Me.GetType().Assembly.Location), FileName)
        End Function
    End Class

    ''' <summary>The ADO connection to the company database.</summary>
    Public Class AdoConnection
        Friend ReadOnly Company As SAPbobsCOM.Company
        Friend Sub New(comp As SAPbobsCOM.Company)
            Company = comp
        End Sub
        Public Sub Execute(CommandText As String)
            Company.Run(CommandText)
        End Sub
    End Class
End Namespace
