<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks the plug-in factory in both directions: every entry it lists must be creatable by name,
''' an unknown name must give nothing, and the language passed at creation must choose the message
''' text.
''' </summary>
Public Class CatalogueTests

    <Fact>
    Public Sub CatalogueListsAndCreatesEveryPlugin()
        Dim factory As ISAFPluginNET = New DefaultPlugin()
        Dim types = factory.PluginTypes()
        ' The catalogue must hold exactly 15 entries, so adding or removing a plug-in means
        ' changing this number as well.
        Assert.Equal(15, types.Count)
        For Each info In types
            ' Only the text after the first dot of ClassName is passed to CreatePlugin, so
            ' "X.EAKInvExp" gives "EAKInvExp". A name with no dot gives -1 + 1 = 0, so the whole
            ' name is used.
            Dim name As String = info.ClassName.Substring(info.ClassName.IndexOf("."c) + 1)
            Dim plugin = factory.CreatePlugin(name, SAFLanguageEnum.elangENG)
            Assert.NotNull(plugin)
        Next
        ' An unknown name must give Nothing rather than throw; the language argument is left to
        ' its default here.
        Assert.Null(factory.CreatePlugin("NoSuchPlugin"))
    End Sub

    <Fact>
    Public Sub CreatePluginSetsTheMessageLanguage()
        Dim factory As ISAFPluginNET = New DefaultPlugin()
        Dim english = factory.CreatePlugin("EAKInvExp", SAFLanguageEnum.elangENG)
        Assert.Equal("E-Invoice file (*.xml)|*.xml", english.Properties.ParamsValue("FileMask"))
        ' elangDEFAULT yields the Estonian mask, so for this plug-in the default language is
        ' Estonian and not English.
        Dim estonian = factory.CreatePlugin("EAKInvExp", SAFLanguageEnum.elangDEFAULT)
        Assert.Equal("E-arvete fail (*.xml)|*.xml", estonian.Properties.ParamsValue("FileMask"))
    End Sub

End Class
