''' <summary>
''' Holds the results of utils.GetSysFunc and utils.GetProjFunc, fetched once on construction.
''' </summary>
Public Class marray_res
	Public gPrjPerm As Object
	Public gSysPerm As Object
	Sub New()
		init_menu()
	End Sub

	Function init_menu()
		gSysPerm = utils.GetSysFunc()
		gPrjPerm = utils.GetProjFunc()
	End Function

End Class
