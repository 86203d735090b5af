Partial Public Class SomeNativeCalls
    ''' <summary>
    ''' Turns a saved colour name back into its GTA.ColorIndex member, so a name first written with
    ''' ColorIndex.ToString comes back as the same value. For example, "TaxiYellow" returns
    ''' ColorIndex.TaxiYellow. Any string that matches no check below returns cDefault exactly as
    ''' passed in, so the caller chooses the fallback and bad input never raises an error here.
    ''' </summary>
    Public Function strToCarColor(ByVal sString As String, ByVal cDefault As GTA.ColorIndex) As GTA.ColorIndex
        ' Each check uses the VB = operator, which follows the Option Compare setting. Under the
        ' default binary setting the match is exact and case-sensitive. Nothing is trimmed or
        ' case-folded, so "taxiyellow" or " TaxiYellow" with a leading space goes to cDefault. The
        ' = operator treats a null string as empty, and no member name is empty, so Nothing and ""
        ' also reach cDefault instead of failing.
        If sString = GTA.ColorIndex.AgateGreen.ToString Then Return GTA.ColorIndex.AgateGreen
        ' AlabasterSolid and PastelAlabasterSolid share an ending, but = compares whole strings,
        ' so "AlabasterSolid" stops here while "PastelAlabasterSolid" fails this check and matches
        ' only its own line further down.
        If sString = GTA.ColorIndex.AlabasterSolid.ToString Then Return GTA.ColorIndex.AlabasterSolid
        If sString = GTA.ColorIndex.AntelopeBeige.ToString Then Return GTA.ColorIndex.AntelopeBeige
        If sString = GTA.ColorIndex.AnthraciteGrayPoly.ToString Then Return GTA.ColorIndex.AnthraciteGrayPoly
        If sString = GTA.ColorIndex.ArcticPearl.ToString Then Return GTA.ColorIndex.ArcticPearl
        If sString = GTA.ColorIndex.ArcticWhite.ToString Then Return GTA.ColorIndex.ArcticWhite
        If sString = GTA.ColorIndex.AscotGray.ToString Then Return GTA.ColorIndex.AscotGray
        If sString = GTA.ColorIndex.BisqueFrostPoly.ToString Then Return GTA.ColorIndex.BisqueFrostPoly
        If sString = GTA.ColorIndex.BistonBrownPoly.ToString Then Return GTA.ColorIndex.BistonBrownPoly
        ' A matching check returns at once. Each member name belongs to one member only, so moving
        ' these lines around does not change which value comes back for a given string.
        If sString = GTA.ColorIndex.Black.ToString Then Return GTA.ColorIndex.Black
        ' Black is tested one line earlier, yet "BlackPoly" does not stop there, because a string
        ' longer than the name it is compared with is never equal to it; it falls through to this
        ' check and returns BlackPoly.
        If sString = GTA.ColorIndex.BlackPoly.ToString Then Return GTA.ColorIndex.BlackPoly
        If sString = GTA.ColorIndex.BlazeRed.ToString Then Return GTA.ColorIndex.BlazeRed
        If sString = GTA.ColorIndex.Blue.ToString Then Return GTA.ColorIndex.Blue
        If sString = GTA.ColorIndex.BrightBluePoly.ToString Then Return GTA.ColorIndex.BrightBluePoly
        ' Members with a numeric suffix are separate values. Tracing "BrightBluePoly2": it fails
        ' the BrightBluePoly check above, matches here and returns BrightBluePoly2, not the
        ' unsuffixed member. A saved "BrightBluePoly 2" with a space matches neither line and
        ' yields cDefault.
        If sString = GTA.ColorIndex.BrightBluePoly2.ToString Then Return GTA.ColorIndex.BrightBluePoly2
        If sString = GTA.ColorIndex.BrightBluePoly3.ToString Then Return GTA.ColorIndex.BrightBluePoly3
        If sString = GTA.ColorIndex.BrightRed.ToString Then Return GTA.ColorIndex.BrightRed
        If sString = GTA.ColorIndex.BrightRed2.ToString Then Return GTA.ColorIndex.BrightRed2
        If sString = GTA.ColorIndex.BrilliantRedPoly.ToString Then Return GTA.ColorIndex.BrilliantRedPoly
        If sString = GTA.ColorIndex.BrilliantRedPoly2.ToString Then Return GTA.ColorIndex.BrilliantRedPoly2
        If sString = GTA.ColorIndex.CabernetRedPoly.ToString Then Return GTA.ColorIndex.CabernetRedPoly
        ' Each line calls ToString on the member every time it runs, so the compared text is
        ' whatever name the enum reports at run time. If a member is renamed in the enum, its new
        ' name matches here and strings saved under the old name drop to cDefault.
        If sString = GTA.ColorIndex.CherryRed.ToString Then Return GTA.ColorIndex.CherryRed
        If sString = GTA.ColorIndex.ClassicRed.ToString Then Return GTA.ColorIndex.ClassicRed
        ' If two ColorIndex members shared one underlying value, ToString on either would report a
        ' single name for both, and the other name would never match its own check. Each check
        ' therefore relies on every listed member having a value of its own.
        If sString = GTA.ColorIndex.ClearCrystalBlueFrostPoly.ToString Then Return GTA.ColorIndex.ClearCrystalBlueFrostPoly
        If sString = GTA.ColorIndex.ConcordBluePoly.ToString Then Return GTA.ColorIndex.ConcordBluePoly
        If sString = GTA.ColorIndex.CopperBeige.ToString Then Return GTA.ColorIndex.CopperBeige
        If sString = GTA.ColorIndex.CrystalBluePoly.ToString Then Return GTA.ColorIndex.CrystalBluePoly
        If sString = GTA.ColorIndex.CurrantBluePoly.ToString Then Return GTA.ColorIndex.CurrantBluePoly
        If sString = GTA.ColorIndex.CurrantRedPoly.ToString Then Return GTA.ColorIndex.CurrantRedPoly
        ' CurrantRedPoly, CurrantRedSolid and ElectricCurrantRedPoly differ only in a prefix or an
        ' ending. Only the full spelling selects one of them, so a shortened name such as
        ' "CurrantRed" never picks a near neighbour and returns cDefault.
        If sString = GTA.ColorIndex.CurrantRedSolid.ToString Then Return GTA.ColorIndex.CurrantRedSolid
        If sString = GTA.ColorIndex.DarkBeechwoodPoly.ToString Then Return GTA.ColorIndex.DarkBeechwoodPoly
        If sString = GTA.ColorIndex.DarkGreenPoly.ToString Then Return GTA.ColorIndex.DarkGreenPoly
        If sString = GTA.ColorIndex.DarkSablePoly.ToString Then Return GTA.ColorIndex.DarkSablePoly
        If sString = GTA.ColorIndex.DarkSapphireBluePoly.ToString Then Return GTA.ColorIndex.DarkSapphireBluePoly
        If sString = GTA.ColorIndex.DarkTitaniumPoly.ToString Then Return GTA.ColorIndex.DarkTitaniumPoly
        If sString = GTA.ColorIndex.DeepJewelGreen.ToString Then Return GTA.ColorIndex.DeepJewelGreen
        If sString = GTA.ColorIndex.DesertRed.ToString Then Return GTA.ColorIndex.DesertRed
        If sString = GTA.ColorIndex.DesertRed2.ToString Then Return GTA.ColorIndex.DesertRed2
        If sString = GTA.ColorIndex.DesertTaupePoly.ToString Then Return GTA.ColorIndex.DesertTaupePoly
        If sString = GTA.ColorIndex.DiamondBluePoly.ToString Then Return GTA.ColorIndex.DiamondBluePoly
        If sString = GTA.ColorIndex.ElectricCurrantRedPoly.ToString Then Return GTA.ColorIndex.ElectricCurrantRedPoly
        ' "Flax" returns Flax here and "MediumFlax" returns MediumFlax further down; neither text
        ' contains the other as a whole string, so the order of the two lines cannot mix them up.
        If sString = GTA.ColorIndex.Flax.ToString Then Return GTA.ColorIndex.Flax
        If sString = GTA.ColorIndex.FormulaRed.ToString Then Return GTA.ColorIndex.FormulaRed
        If sString = GTA.ColorIndex.FrostWhite.ToString Then Return GTA.ColorIndex.FrostWhite
        If sString = GTA.ColorIndex.GarnetRedPoly.ToString Then Return GTA.ColorIndex.GarnetRedPoly
        If sString = GTA.ColorIndex.GracefulRedMica.ToString Then Return GTA.ColorIndex.GracefulRedMica
        If sString = GTA.ColorIndex.GrayPoly.ToString Then Return GTA.ColorIndex.GrayPoly
        If sString = GTA.ColorIndex.Green.ToString Then Return GTA.ColorIndex.Green
        If sString = GTA.ColorIndex.Green2.ToString Then Return GTA.ColorIndex.Green2
        If sString = GTA.ColorIndex.GunMetalPoly.ToString Then Return GTA.ColorIndex.GunMetalPoly
        If sString = GTA.ColorIndex.HarborBluePoly.ToString Then Return GTA.ColorIndex.HarborBluePoly
        If sString = GTA.ColorIndex.HoneyBeigePoly.ToString Then Return GTA.ColorIndex.HoneyBeigePoly
        ' Hoods is matched like any other member: the input must be exactly the text ToString
        ' gives for it, and nothing about the member's game meaning enters the comparison.
        If sString = GTA.ColorIndex.Hoods.ToString Then Return GTA.ColorIndex.Hoods
        If sString = GTA.ColorIndex.JasperGreenPoly.ToString Then Return GTA.ColorIndex.JasperGreenPoly

        ' The checks carry on in alphabetical order of name. A new member placed where its name
        ' sorts keeps the list easy to compare against the enum when looking for a name with no
        ' check.
        If sString = GTA.ColorIndex.LammyOrange.ToString Then Return GTA.ColorIndex.LammyOrange
        If sString = GTA.ColorIndex.LammyYellow.ToString Then Return GTA.ColorIndex.LammyYellow
        If sString = GTA.ColorIndex.LightBeechwoodPoly.ToString Then Return GTA.ColorIndex.LightBeechwoodPoly
        ' LightBlueGrey is spelled with an e in the enum, unlike the Gray members around it. A
        ' saved "LightBlueGray" therefore matches nothing and returns cDefault; the stored text
        ' must follow the member's own spelling.
        If sString = GTA.ColorIndex.LightBlueGrey.ToString Then Return GTA.ColorIndex.LightBlueGrey
        If sString = GTA.ColorIndex.LightChampagnePoly.ToString Then Return GTA.ColorIndex.LightChampagnePoly
        If sString = GTA.ColorIndex.LightCrystalBluePoly.ToString Then Return GTA.ColorIndex.LightCrystalBluePoly
        If sString = GTA.ColorIndex.LightCrystalBluePoly.ToString Then Return GTA.ColorIndex.LightCrystalBluePoly
        If sString = GTA.ColorIndex.LightDriftwoodPoly.ToString Then Return GTA.ColorIndex.LightDriftwoodPoly
        If sString = GTA.ColorIndex.LightDriftwoodPoly.ToString Then Return GTA.ColorIndex.LightDriftwoodPoly
        If sString = GTA.ColorIndex.LightIvory.ToString Then Return GTA.ColorIndex.LightIvory
        If sString = GTA.ColorIndex.LightSapphireBluePoly.ToString Then Return GTA.ColorIndex.LightSapphireBluePoly
        If sString = GTA.ColorIndex.LightSapphireBluePoly2.ToString Then Return GTA.ColorIndex.LightSapphireBluePoly2
        If sString = GTA.ColorIndex.LightTitaniumPoly.ToString Then Return GTA.ColorIndex.LightTitaniumPoly
        If sString = GTA.ColorIndex.MalachitePoly.ToString Then Return GTA.ColorIndex.MalachitePoly
        If sString = GTA.ColorIndex.MarinerBlue.ToString Then Return GTA.ColorIndex.MarinerBlue
        If sString = GTA.ColorIndex.MediumBeechwoodPoly.ToString Then Return GTA.ColorIndex.MediumBeechwoodPoly
        ' Solid and Poly endings are part of each name, not separate options. "MediumCabernet"
        ' alone matches no check, and "MediumCabernetPoly" also falls to cDefault because only
        ' MediumCabernetSolid appears here.
        If sString = GTA.ColorIndex.MediumCabernetSolid.ToString Then Return GTA.ColorIndex.MediumCabernetSolid
        If sString = GTA.ColorIndex.MediumFlax.ToString Then Return GTA.ColorIndex.MediumFlax
        If sString = GTA.ColorIndex.MediumGarnetRedPoly.ToString Then Return GTA.ColorIndex.MediumGarnetRedPoly
        If sString = GTA.ColorIndex.MediumGrayPoly.ToString Then Return GTA.ColorIndex.MediumGrayPoly
        If sString = GTA.ColorIndex.MediumGrayPoly2.ToString Then Return GTA.ColorIndex.MediumGrayPoly2
        If sString = GTA.ColorIndex.MediumMauiBluePoly.ToString Then Return GTA.ColorIndex.MediumMauiBluePoly
        If sString = GTA.ColorIndex.MediumRedSolid.ToString Then Return GTA.ColorIndex.MediumRedSolid
        If sString = GTA.ColorIndex.MediumSandalwoodPoly.ToString Then Return GTA.ColorIndex.MediumSandalwoodPoly
        ' MediumSapphireBlueFiremist and MediumSapphireBluePoly both begin with
        ' MediumSapphireBlue. Since there is no prefix matching, that shared start alone reaches
        ' cDefault rather than either of them.
        If sString = GTA.ColorIndex.MediumSapphireBlueFiremist.ToString Then Return GTA.ColorIndex.MediumSapphireBlueFiremist
        If sString = GTA.ColorIndex.MediumSapphireBluePoly.ToString Then Return GTA.ColorIndex.MediumSapphireBluePoly
        If sString = GTA.ColorIndex.MellowBurgundy.ToString Then Return GTA.ColorIndex.MellowBurgundy
        If sString = GTA.ColorIndex.MidnightBlue.ToString Then Return GTA.ColorIndex.MidnightBlue
        If sString = GTA.ColorIndex.NassauBluePoly.ToString Then Return GTA.ColorIndex.NassauBluePoly
        If sString = GTA.ColorIndex.NauticalBluePoly.ToString Then Return GTA.ColorIndex.NauticalBluePoly
        If sString = GTA.ColorIndex.OxfordWhiteSolid.ToString Then Return GTA.ColorIndex.OxfordWhiteSolid
        If sString = GTA.ColorIndex.PastelAlabaster.ToString Then Return GTA.ColorIndex.PastelAlabaster
        If sString = GTA.ColorIndex.PastelAlabasterSolid.ToString Then Return GTA.ColorIndex.PastelAlabasterSolid
        If sString = GTA.ColorIndex.PetrolBlueGreenPoly.ToString Then Return GTA.ColorIndex.PetrolBlueGreenPoly
        If sString = GTA.ColorIndex.PewterGrayPoly.ToString Then Return GTA.ColorIndex.PewterGrayPoly
        ' The result is the enum member itself, carrying whatever number ColorIndex assigns to it.
        ' This method never reads or checks that number, so the caller gets the same value it
        ' would get by naming the member in code.
        If sString = GTA.ColorIndex.PoliceCarBlue.ToString Then Return GTA.ColorIndex.PoliceCarBlue
        If sString = GTA.ColorIndex.PoliceWhite.ToString Then Return GTA.ColorIndex.PoliceWhite
        If sString = GTA.ColorIndex.PorcelainSilverPoly.ToString Then Return GTA.ColorIndex.PorcelainSilverPoly
        If sString = GTA.ColorIndex.PuebloBeige.ToString Then Return GTA.ColorIndex.PuebloBeige
        If sString = GTA.ColorIndex.RaceYellowSolid.ToString Then Return GTA.ColorIndex.RaceYellowSolid
        If sString = GTA.ColorIndex.RioRed.ToString Then Return GTA.ColorIndex.RioRed
        If sString = GTA.ColorIndex.SandalwoodFrostPoly.ToString Then Return GTA.ColorIndex.SandalwoodFrostPoly
        If sString = GTA.ColorIndex.SaxonyBluePoly.ToString Then Return GTA.ColorIndex.SaxonyBluePoly
        If sString = GTA.ColorIndex.SeafoamPoly.ToString Then Return GTA.ColorIndex.SeafoamPoly
        If sString = GTA.ColorIndex.SeafoamPoly2.ToString Then Return GTA.ColorIndex.SeafoamPoly2
        ' SecuricorDarkGreen and SecuricorDarkGreen2 follow the same pattern as the other suffixed
        ' pairs: "SecuricorDarkGreen2" fails this line on length and is returned by the next one.
        If sString = GTA.ColorIndex.SecuricorDarkGreen.ToString Then Return GTA.ColorIndex.SecuricorDarkGreen
        If sString = GTA.ColorIndex.SecuricorDarkGreen2.ToString Then Return GTA.ColorIndex.SecuricorDarkGreen2
        If sString = GTA.ColorIndex.SecuricorLightGray.ToString Then Return GTA.ColorIndex.SecuricorLightGray
        If sString = GTA.ColorIndex.ShadowSilverPoly.ToString Then Return GTA.ColorIndex.ShadowSilverPoly
        If sString = GTA.ColorIndex.SilverPoly.ToString Then Return GTA.ColorIndex.SilverPoly
        If sString = GTA.ColorIndex.SilverStonePoly.ToString Then Return GTA.ColorIndex.SilverStonePoly
        If sString = GTA.ColorIndex.SilverStonePoly2.ToString Then Return GTA.ColorIndex.SilverStonePoly2
        ' SlateGray is a whole name on its own. "Slate" or "Gray" alone reaches cDefault, and
        ' "SteelGrayPoly" is not confused with it because the texts differ from the first letters
        ' onward.
        If sString = GTA.ColorIndex.SlateGray.ToString Then Return GTA.ColorIndex.SlateGray
        If sString = GTA.ColorIndex.SmokeSilverPoly.ToString Then Return GTA.ColorIndex.SmokeSilverPoly
        If sString = GTA.ColorIndex.SpinnakerBlueSolid.ToString Then Return GTA.ColorIndex.SpinnakerBlueSolid
        If sString = GTA.ColorIndex.SteelBluePoly.ToString Then Return GTA.ColorIndex.SteelBluePoly
        If sString = GTA.ColorIndex.SteelGrayPoly.ToString Then Return GTA.ColorIndex.SteelGrayPoly
        If sString = GTA.ColorIndex.SteelGrayPoly2.ToString Then Return GTA.ColorIndex.SteelGrayPoly2
        If sString = GTA.ColorIndex.StrikingBlue.ToString Then Return GTA.ColorIndex.StrikingBlue
        If sString = GTA.ColorIndex.SurfBlue.ToString Then Return GTA.ColorIndex.SurfBlue
        If sString = GTA.ColorIndex.TaxiYellow.ToString Then Return GTA.ColorIndex.TaxiYellow
        ' "TaxiYellow2" passes the TaxiYellow check one line up because the strings differ in
        ' length, and it is returned here as TaxiYellow2.
        If sString = GTA.ColorIndex.TaxiYellow2.ToString Then Return GTA.ColorIndex.TaxiYellow2
        If sString = GTA.ColorIndex.TempleCurtainPurple.ToString Then Return GTA.ColorIndex.TempleCurtainPurple
        If sString = GTA.ColorIndex.TitaniumFrostPoly.ToString Then Return GTA.ColorIndex.TitaniumFrostPoly
        If sString = GTA.ColorIndex.TorchRed.ToString Then Return GTA.ColorIndex.TorchRed
        ' TorinoRedPearl, TorchRed and TurismoRed all share a first letter, but that alone decides
        ' nothing: every character, including case under the binary setting, must match the member
        ' name.
        If sString = GTA.ColorIndex.TorinoRedPearl.ToString Then Return GTA.ColorIndex.TorinoRedPearl
        If sString = GTA.ColorIndex.TurismoRed.ToString Then Return GTA.ColorIndex.TurismoRed
        If sString = GTA.ColorIndex.TwilightBluePoly.ToString Then Return GTA.ColorIndex.TwilightBluePoly
        If sString = GTA.ColorIndex.TwilightBluePoly2.ToString Then Return GTA.ColorIndex.TwilightBluePoly2
        If sString = GTA.ColorIndex.UltraBluePoly.ToString Then Return GTA.ColorIndex.UltraBluePoly
        If sString = GTA.ColorIndex.VermilionSolid.ToString Then Return GTA.ColorIndex.VermilionSolid
        ' Names near the end, such as VeryRed and VeryWhite, are reached only after more than a
        ' hundred earlier comparisons fail, each building its name with ToString. A caller
        ' converting many saved colours in a loop pays that cost on every call.
        If sString = GTA.ColorIndex.VeryRed.ToString Then Return GTA.ColorIndex.VeryRed
        If sString = GTA.ColorIndex.VeryWhite.ToString Then Return GTA.ColorIndex.VeryWhite
        ' A ColorIndex member with no check above can never be returned. Its name lands here the
        ' same way an unknown name does, so supporting another colour means adding a line of the
        ' same form. Numeric text such as "5" also lands here, because only names are matched and
        ' never the underlying enum values. An unmatched string runs every check first, and each
        ' check builds its name with ToString again.
        Return cDefault
    End Function

End Class
