' Builds deferred usage-statistics producers. The returned function reads the view model only when
' it is invoked, so it reports the values at that moment, not at build time.
Imports DMPresLinkPPT.PitchFlair
Imports System.Globalization
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT.PitchFlair.Usage
    Public Module UsageBuilders

        Public Function UpdatePitchbookUsageBuilder(ByVal model As ViewModel) As Func(Of Dictionary(Of String, String))
            ' A null model is logged here, and the function is still returned.
            If model Is Nothing Then
                Logger.LogError(
                    $"Usage : Incomplete usage stats as {NameOf(UpdatePitchbookUsageBuilder)} received null {NameOf(model)}.")
            End If

            Return Function()
                       ' Invariant culture keeps the output independent of locale: booleans come
                       ' out as "True" or "False", and 3 selected shapes give "3".
                       Return New Dictionary(Of String, String) From
                              {
                                  {"NumShapesSelected", model.NumShapesSelected.ToString(CultureInfo.InvariantCulture)},
                                  {
                                      "ShouldRestrictContentSize",
                                      model.ShouldRestrictContentSize.ToString(CultureInfo.InvariantCulture)
                                  },
                                  {
                                      "AlwaysOnTop",
                                      model.AlwaysOnTop.ToString(CultureInfo.InvariantCulture)
                                  }}
                   End Function
        End Function

    End Module
End Namespace
