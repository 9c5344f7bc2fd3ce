' Stand-in for the host's session context (Obtaza.Connect.Component): the signed-in user, the
' shop database and its active company, as the host sets them up before it calls the module.
Imports System.Globalization
Imports System.Security.Principal
Imports Obtaza.Connect.Database
Imports Obtaza.Connect.Franchise.PersistentObjects

Namespace Obtaza.Connect

    Public Class Component

        Private Shared _dataServer As DataServer
        Private Shared _company As Company
        Private Shared _token As IPrincipal

        ''' <summary>
        ''' What the host does at start-up: opens the shop database (a new file gets the schema),
        ''' signs in the current user and makes the database's company (the first, or companyId) active.
        ''' </summary>
        Public Shared Sub OpenSession(ByVal databaseFile As String, Optional ByVal companyId As Integer = 0)
            CloseSession()
            _dataServer = New DataServer(databaseFile)
            PersistentObject.ForgetColumns()
            _token = New GenericPrincipal(New GenericIdentity(Environment.UserName), New String() {})
            Dim rows As DataTable = _dataServer.Query("select * from Company where @p0 = 0 or CompanyID = @p0 order by CompanyID", companyId)
            If rows.Rows.Count = 0 Then Throw New InvalidOperationException("The shop database holds no company (table Company).")
            _company = New Company
            _company.LoadRow(rows.Rows(0))
        End Sub

        Public Shared Sub CloseSession()
            If _dataServer IsNot Nothing Then _dataServer.Close()
            _dataServer = Nothing
            _company = Nothing
        End Sub

        Public Shared ReadOnly Property DataServer As DataServer
            Get
                Return _dataServer
            End Get
        End Property

        Public Shared ReadOnly Property ActiveCompany As Company
            Get
                Return _company
            End Get
        End Property

        Public Shared ReadOnly Property ActiveCompanyId As Integer
            Get
                Return _company.CompanyID
            End Get
        End Property

        Public Shared ReadOnly Property SecurityToken As IPrincipal
            Get
                Return _token
            End Get
        End Property

        Public Shared ReadOnly Property IntegratedSupplierSystemName As String
            Get
                Return _company.IntegratedSupplierSystemName
            End Get
        End Property

        Public Shared ReadOnly Property IntegratedTillSystemName As String
            Get
                Return _company.IntegratedTillSystemName
            End Get
        End Property

        ''' <summary>The text of a host parameter record (table ParamRecord); "" when there is none.</summary>
        Public Shared Function GetParamRecord(ByVal key As String) As String
            Return CStr(PersistentObject.ConvertTo(_dataServer.ExecuteScalar("select ParamValue from ParamRecord where ParamName = @p0", key), GetType(String)))
        End Function

        ''' <summary>The accounting (Sage) server is outside this program: nothing to connect to here.</summary>
        Public Shared Sub ConnectToSage()
        End Sub

        Public Shared Sub DisconnectFromSage()
        End Sub

        Public Shared Function PrepareTextCommand(ByVal sql As String) As IDbCommand
            Return _dataServer.PrepareTextCommand(sql)
        End Function

        ''' <summary>The week code of a date: the year and its ISO-style week, as yyyyww.</summary>
        Public Shared Function GetWeekNumber(ByVal d As Date) As String
            Dim week As Integer = CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
            Return String.Format("{0:0000}{1:00}", d.Year, week)
        End Function

    End Class

    ''' <summary>The active company: a row of the table Company.</summary>
    Public Class Company
        Inherits PersistentObject

        Private _vmeShops As Dictionary(Of String, String)

        Public Sub New()
            MyBase.New("Company", "CompanyID")
        End Sub

        Public Property CompanyID As Integer
        Public Property CompanyName As String
        Public Property FCPartnerType As ACSFranchisePartners
        Public Property RCPartnerType As ACSRetailPartners
        Public Property EDIBWGSupplierCode As String
        Public Property IntegratedSupplierSystemName As String
        Public Property IntegratedTillSystemName As String

        ''' <summary>The company's EDI suppliers, in the order they were set up.</summary>
        Public ReadOnly Property EDISuppliers As EDISuppliers
            Get
                Dim list As New EDISuppliers
                list.LoadBySQL("select * from FCEDISupplier where CompanyID = @p0 order by FCEDISupplierID", CompanyID)
                Return list
            End Get
        End Property

        Public ReadOnly Property EDIBWGSupplier As EDISupplier
            Get
                Return EDISuppliers.Fetch(EDIBWGSupplierCode)
            End Get
        End Property

        ''' <summary>Reloads the company's VME shops (table VMEShop).</summary>
        Public Sub RefreshVMESHops()
            _vmeShops = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each row As DataRow In DataServer.Query("select NISACode, VMEShopCode from VMEShop where CompanyID = @p0", CompanyID).Rows
                _vmeShops(CStr(row(0))) = CStr(row(1))
            Next
        End Sub

        ''' <summary>The VME shop code of a NISA shop code; "" when the shop is not set up.</summary>
        Public Function GetVMEShopByNISACode(ByVal nisaCode As String, ByVal refresh As Boolean) As String
            If refresh OrElse _vmeShops Is Nothing Then RefreshVMESHops()
            Dim code As String = Nothing
            Return If(_vmeShops.TryGetValue(If(nisaCode, String.Empty).Trim, code), code, String.Empty)
        End Function

    End Class

    Public Enum ACSFranchisePartners
        VALVIDOR = 1
        NISA = 2
        BelritixWarehouse = 3
        Musgraves = 4
        SPAR_Malta = 5
    End Enum

    ''' <summary>Compared with the same FCPartnerType as ACSFranchisePartners, so the values line up.</summary>
    Public Enum RALNONOFranchisePartners
        Valreno = 1
        Valbetro = 2
        Evrero = 3
        Obnonor = 4
        Zalreno = 5
    End Enum

    Public Enum ACSRetailPartners
        MELREZA = 1
        BrasaRiaDT = 2
        BrasaRia = 3
        BALAutomation = 4
        BALInception = 5
        CodMind = 6
        HendersonTech = 7
        TheWorks = 8
        TheWorksEssentials = 9
    End Enum

End Namespace

Namespace Obtaza.Connect.Franchise

    ''' <summary>Stand-in for the host's franchise session: the active company's franchise parameters.</summary>
    Public Class Component
        Inherits Obtaza.Connect.Component

        Public Shared ReadOnly Property ParameterInfo As PersistentFCParameter
            Get
                Dim rows As DataTable = DataServer.Query("select * from FCParameter where CompanyID = @p0", ActiveCompanyId)
                If rows.Rows.Count = 0 Then Throw New InvalidOperationException("The active company has no parameters (table FCParameter).")
                Dim info As New PersistentFCParameter
                info.LoadRow(rows.Rows(0))
                Return info
            End Get
        End Property

    End Class

    ''' <summary>Stand-in for the host's base of every import manager: the session members they use.</summary>
    Public Class ManagerBase

        Protected Shared ReadOnly Property ParameterInfo As PersistentFCParameter
            Get
                Return Component.ParameterInfo
            End Get
        End Property

        Protected Shared ReadOnly Property DataServer As Obtaza.Connect.Database.DataServer
            Get
                Return Component.DataServer
            End Get
        End Property

        Protected Shared ReadOnly Property ActiveCompany As Company
            Get
                Return Component.ActiveCompany
            End Get
        End Property

        Protected Shared ReadOnly Property ActiveCompanyId As Integer
            Get
                Return Component.ActiveCompanyId
            End Get
        End Property

        Protected Shared ReadOnly Property SecurityToken As IPrincipal
            Get
                Return Component.SecurityToken
            End Get
        End Property

        Protected Shared ReadOnly Property IntegratedTillSystemName As String
            Get
                Return Component.IntegratedTillSystemName
            End Get
        End Property

        Protected Shared Function PrepareSPCommand(ByVal spName As String) As System.Data.SqlClient.SqlCommand
            Return DataServer.PrepareSPCommand(spName)
        End Function

        Protected Shared Function ExecuteSPFillDataTable(ByVal cmd As System.Data.SqlClient.SqlCommand) As DataTable
            Return DataServer.FillDataTable(cmd)
        End Function

    End Class

End Namespace
