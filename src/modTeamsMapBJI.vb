''' <summary>
''' Copies Teams application values into the scalars and arrays used as data server inputs.
''' TeamsMapBJI acts only on an application named "Teams". It copies support dimensions into their
''' Ver counterparts and fills empty tube length, pattern and pitch from other scalars. It then
''' calls MapNoneData, which turns -1 values into 0. MapPartCostInfo separately copies the part
''' number and unit cost result arrays into the input arrays of the same names.
''' </summary>
Friend Module modTeamsMapBJI

    ''' <summary>
    ''' This method extends sub TeamsMapBJI which map between Teams result and Data server input.
    ''' </summary>
    ''' <param name="pApp">Teams Application</param>
    ''' <remarks></remarks>
    Public Sub MapPartCostInfo(pApp As ATVApp)
        With pApp
            ' The direction is result to input, so the input arrays take the calculated part
            ' numbers and unit costs.
            .ATVService.CopyArray(.ResultArrays("PartNumber"), .Arrays("PartNumber"))
            .ATVService.CopyArray(.ResultArrays("PartUnitCost"), .Arrays("PartUnitCost"))
        End With
    End Sub

    ''' <summary>
    ''' This method is map between Teams result and Data server inputs.
    ''' </summary>
    ''' <param name="pApp"></param>
    ''' <remarks></remarks>
    Public Sub TeamsMapBJI(pApp As ATVApp)
        ' Any other application is left unchanged.
        If pApp.Name <> "Teams" Then
            Exit Sub
        End If
        With pApp
            'set part supplier related fields
            .Scalars("SupADistFaceFrTshVer").Value = .Scalars("SupADistFaceFrTsh").Value
            .Scalars("SupBasePltDepthVer").Value = .Scalars("SupBasePltDepth").Value
            .Scalars("SupBasePltThkVer").Value = .Scalars("SupBasePltThk").Value
            .Scalars("SupBasePltWidthVer").Value = .Scalars("SupBasePltWidth").Value
            .Scalars("SupBoltHoleDiaVer").Value = .Scalars("SupBoltHoleDia").Value
            .Scalars("SupDistEdgeXAxisVer").Value = .Scalars("SupDistEdgeXAxis").Value
            .Scalars("SupGusNumVer").Value = .Scalars("SupGusNum").Value
            .Scalars("SupGusThkVer").Value = .Scalars("SupGusThk").Value
            .Scalars("SupWearPltThkVer").Value = .Scalars("SupWearPltThk").Value

            ' Length is derived only when TubeLenInches is empty and TubeLng has a value, so an
            ' existing entry is never overwritten.
            If (.Scalars("TubeLenInches").IsEmpty()) Then
                If (Not .Scalars("TubeLng").IsEmpty()) Then
                    ' With UomSet 1 the value is multiplied by 12, so 10 becomes 120. Any other
                    ' unit set copies TubeLng unchanged.
                    If (.UomSet = 1) Then
                        .Scalars("TubeLenInches").Value = .Scalars("TubeLng").Value * 12
                    Else
                        .Scalars("TubeLenInches").Value = .Scalars("TubeLng").Value
                    End If
                End If
            End If

            If (.Scalars("TubePattern").IsEmpty()) Then
                If (Not .Scalars("TubePattern2").IsEmpty()) Then
                    .Scalars("TubePattern").Value = .Scalars("TubePattern2").Value
                Else
                    ' With neither pattern present, TubePattern defaults to 0. TubePitch below has
                    ' no such default and stays empty.
                    .Scalars("TubePattern").Value = 0
                End If
            End If

            If (.Scalars("TubePitch").IsEmpty()) Then
                If (Not .Scalars("TubePitch2").IsEmpty()) Then
                    .Scalars("TubePitch").Value = .Scalars("TubePitch2").Value
                End If
            End If

            ' This runs after the Ver copies. SupBoltHoleDiaVer and SupWearPltThkVer therefore
            ' keep a -1 that MapNoneData then replaces with 0 only in their source scalars.
            MapNoneData(pApp)
        End With
    End Sub

    Private Sub MapNoneData(pApp As ATVApp)
        Dim noneScalars As New List(Of String)
        Dim s As ATVScalar
        Dim i As Short
        With noneScalars
            .Add("CorAllowSS")
            .Add("CorAllowTS")
            .Add("EJCorAll")
            .Add("EJCrownRad")
            .Add("EJKnuRad")
            .Add("EJouterCylThk")
            .Add("EJStrFlgLenIn")
            .Add("EJStrFlgLenOut")
            .Add("LiftLugsRePadThk")
            .Add("SupBoltHoleDia")
            .Add("SupCorAllow")
            .Add("SupWearPltThk")
            .Add("TshSSCorAll")
            .Add("TshTSCorAll")
            .Add("TubeProj")
        End With

        ' A lookup that returns Nothing is skipped. Only values equal to -1 are written, as the
        ' string "0" through SetField; other values stay as they are.
        For i = 0 To CShort(noneScalars.Count - 1)
            s = pApp.Scalars(noneScalars.Item(i))
            If s IsNot Nothing Then
                If s.Value = -1 Then s.SetField("0")
            End If
        Next
    End Sub

End Module
