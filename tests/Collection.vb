''' <summary>The tests share one database, one INI and one spool folder: they run one at a time.</summary>
<CollectionDefinition("LorraTix", DisableParallelization:=True)>
Public Class LorraTixCollection
End Class
