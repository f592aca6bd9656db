Imports PWID
Imports PWUtil4
Imports System.Reflection

Friend Module modGlobalVariables
    Public PACTware As clsPACTware = Nothing ' kann von startup oder von SetActiveProject gesetzt sein
    Public FDTContainer As clsFDTContainer = Nothing

    ''' <summary>
    ''' Stays Nothing until CreateCatalogue runs. The trace and error helpers check for Nothing
    ''' before forwarding.
    ''' </summary>
    Public PWDO As clsCreateCatalogueHelper = Nothing

End Module
