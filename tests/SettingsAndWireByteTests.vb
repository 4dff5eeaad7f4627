Imports System.Reflection
Imports Cashlogy_PI
Imports NORVORA
Imports Xunit

Public Class SettingsAndWireByteTests

    <Fact>
    Public Sub Settings_RoundTripThroughXml()
        ' Every property here gets a value, so any property the XML fails to carry shows up in the
        ' strict comparison.
        Dim saved As New clsCashlogyPluginSettings With {
            .Enabled = False, .SortOrder = 7, .CashlogyIP = "till-7", .CashlogyPort = 9000,
            .Timeout_T0 = 1, .Timeout_T1 = 2, .Timeout_T2 = 3, .Timeout_T3 = 4, .Timeout_T4 = 5}
        Dim xml As String = saved.SerializeToXML()
        ' The root element keeps the name clsPluginSettings, not the class's own name.
        Assert.Contains("<clsPluginSettings", xml)
        Assert.Equivalent(saved, clsCashlogyPluginSettings.DeserializeFromXML(xml), strict:=True)
    End Sub

    <Fact>
    Public Sub Settings_FromAnEmptyString_AreTheDefaults()
        ' An empty string gives a default instance instead of an error.
        Assert.Equivalent(New clsCashlogyPluginSettings, clsCashlogyPluginSettings.DeserializeFromXML(""), strict:=True)
    End Sub

    <Fact>
    Public Sub WireByte_IsReadFromTheValuesAttribute()
        Assert.Equal(CByte(&H3A), GetType(enumCurrency).GetField(NameOf(enumCurrency.EUR)).GetCustomAttribute(Of J2.ByteReference)().Value)
        ' NotYetSet carries no attribute, so it has no wire byte.
        Assert.Null(GetType(enumCommandOrResponse).GetField(NameOf(enumCommandOrResponse.NotYetSet)).GetCustomAttribute(Of J2.ByteReference)())
    End Sub

End Class
