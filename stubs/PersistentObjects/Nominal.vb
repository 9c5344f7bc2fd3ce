' Stand-in for the host's persistent objects: nominal accounts, tax rates and wholesaler nominal maps.
Imports Obtaza.Connect.Database

Namespace Obtaza.Connect.Franchise.PersistentObjects

    ''' <summary>The company's nominal accounts (table FCNominalAccount), keyed by the till's integration codes.</summary>
    Public Class NominalAccounts
        Inherits PersistentCollection(Of NominalAccount)

        Private Const ByIntegration As String = "IntegrationDepartment = @p0 and IntegrationSubDepartment = @p1 and IntegrationCostCentre = @p2"

        Public Function LoadByIntegrationNominal(ByVal department As String, ByVal subDepartment As String, ByVal costCentre As String) As Boolean
            Return LoadWhere(ByIntegration, department, subDepartment, costCentre)
        End Function

        ''' <summary>The first account with those integration codes, or Nothing.</summary>
        Public Shared Function Fetch(ByVal department As String, ByVal subDepartment As String, ByVal costCentre As String) As NominalAccount
            Return FetchWhere(ByIntegration, department, subDepartment, costCentre)
        End Function

        ''' <summary>The account with that ID, or Nothing (also for 0).</summary>
        Friend Shared Function FetchByID(ByVal fcNominalAccountID As Long) As NominalAccount
            If fcNominalAccountID = 0 Then Return Nothing
            Return FetchWhere("FCNominalAccountID = @p0", fcNominalAccountID)
        End Function

    End Class

    Public Class NominalAccount
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("FCNominalAccount", "FCNominalAccountID")
        End Sub

        Public Property FCNominalAccountID As Long
        Public Property CompanyID As Integer
        Public Property LoginName As String
        Public Property IntegrationDepartment As String
        Public Property IntegrationSubDepartment As String
        Public Property IntegrationCostCentre As String
        Public Property IntegrationNominalDescr As String
        Public Property NominalCode As String
        Public Property CostCentre As String
        Public Property Department As String
        Public Property NominalDescription As String
        Public Property DateModified As Date
        Public Property RecordTimeStamp As Date

    End Class

    ''' <summary>The company's tax rates (table FCTaxRate: percentage TaxRate, till code RCIntegrationCode).</summary>
    Public Class TaxRates
        Inherits PersistentCollection(Of TaxRate)

        ''' <summary>The rates whose percentage is exactly rate.</summary>
        Public Function LoadByRate(ByVal rate As Decimal) As Boolean
            Return LoadWhere("TaxRate = @p0", rate)
        End Function

        ''' <summary>
        ''' The percentage the retail mapping gives a till tax code; -1 when the code is not mapped.
        ''' </summary>
        Public Shared Function FetchByRCIntegrationCode(ByVal code As Integer) As Decimal
            Dim rate As Object = DataServer.ExecuteScalar("select TaxRate from [FCTaxRate] where CompanyID = @p0 and RCIntegrationCode = @p1 order by FCTaxRateID limit 1",
                                                          Obtaza.Connect.Component.ActiveCompanyId, code)
            If rate Is Nothing OrElse IsDBNull(rate) Then Return -1D
            Return Convert.ToDecimal(rate)
        End Function

    End Class

    Public Class TaxRate
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("FCTaxRate", "FCTaxRateID")
        End Sub

        Public Property FCTaxRateID As Long
        Public Property TaxCode As String
        Public Property IntegrationTaxName As String

    End Class

    ''' <summary>The company's mapping of wholesaler product groups to nominals (table FCWholesalerNominalMap).</summary>
    Public Class WholesalerNominalMaps
        Inherits PersistentCollection(Of WholesalerNominalMap)

        Public Shared Function FetchByRef(ByVal reference As String) As WholesalerNominalMap
            Return FetchByRef(reference, String.Empty)
        End Function

        ''' <summary>
        ''' The map of that wholesaler reference. An unknown reference is added to the mapping,
        ''' unmapped (AllowancePc -1) until the user assigns its nominal, and that new map is returned.
        ''' </summary>
        Public Shared Function FetchByRef(ByVal reference As String, ByVal description As String) As WholesalerNominalMap
            Dim map As WholesalerNominalMap = FetchWhere("WholesalerReference = @p0", reference)
            If map Is Nothing Then
                map = New WholesalerNominalMap With {.CompanyID = Obtaza.Connect.Component.ActiveCompanyId, .WholesalerReference = reference,
                                                     .WholesalerDescription = description, .AllowancePc = -1D}
                map.Update()
            End If
            Return map
        End Function

    End Class

    Public Class WholesalerNominalMap
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("FCWholesalerNominalMap", "FCWholesalerNominalMapID")
        End Sub

        Public Property FCWholesalerNominalMapID As Long
        Public Property CompanyID As Integer
        Public Property WholesalerReference As String
        Public Property WholesalerDescription As String
        ''' <summary>The line discount %; below 0 while the reference is not mapped yet.</summary>
        Public Property AllowancePc As Decimal
        Public Property NominalCode As String
        Public Property CostCentre As String
        Public Property Department As String
        Public Property NominalDescription As String

    End Class

End Namespace
