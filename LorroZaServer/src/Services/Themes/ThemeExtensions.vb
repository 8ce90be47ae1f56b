' Extension methods that turn Theme entities into service DTOs and CSS text, and write DTO colors
' back into a theme. Every method walks the color definitions from ThemeColors and looks up each
' one in the theme's Colors map. As a result, defined ids missing from a theme still appear with
' an empty or "undefined" value, and stored values the definitions don't name are left out.
' ToThemeDTO also attaches two preview swatches and HSL figures, which ToHSL computes from hex
' strings.
Imports System.IO.Compression
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Core.Themes
Imports LorroZa.Services.Themes

Namespace Services.Themes
    Friend Module ThemeExtensions

        <Runtime.CompilerServices.Extension()>
        Friend Function GetColorValues(src As Theme) As String
            Dim result As New Text.StringBuilder()
            Dim color As String

            For Each item As ThemeColor In GetThemeColors()

                If Not src.Colors.TryGetValue(item.ID, color) Then color = "undefined"

                result.Append("--").Append(item.ID).Append(": ").Append(color).AppendLine(";")

            Next

            Return result.ToString()
        End Function

        <Runtime.CompilerServices.Extension()>
        Friend Sub SaveColors(dst As Theme, src As ThemeDTO)
            Dim color As String
            Dim colorDTO As ThemeColorDTO

            ' Colors are cleared first so the theme ends up holding exactly the defined ids. A
            ' throw below leaves only the entries written before it.
            dst.Colors.Clear()

            For Each item As ThemeColor In GetThemeColors()
                color = Nothing

                ' A blank DTO value is stored as Nothing.
                If src.Colors.TryGetValue(item.ID, colorDTO) AndAlso Not String.IsNullOrWhiteSpace(colorDTO.Value) Then
                    color = colorDTO.Value
                End If

                If item.IsRequired AndAlso String.IsNullOrWhiteSpace(color) Then
                    Throw New ServiceException(IThemeService.Error.ColorIsRequired, My.Resources.THEME_COLOR_REQUIRED).AddTag("ID", item.ID)
                End If

                dst.Colors(item.ID) = color
            Next
        End Sub

        <Runtime.CompilerServices.Extension()>
        Friend Function ToThemeCollection(src As IEnumerable(Of Theme)) As ThemeCollection
            Dim result As New ThemeCollection()

            For Each item As Theme In src
                ' List entries carry only swatches, not color details.
                result.Add(ToThemeDTO(item, False, False, True))
            Next

            Return result
        End Function

        <Runtime.CompilerServices.Extension()>
        Friend Function ToThemeDTO(src As Theme, Optional setColors As Boolean = False, Optional allColors As Boolean = False, Optional swatches As Boolean = False) As ThemeDTO
            Dim result As New ThemeDTO() With {.ID = src.Id, .Name = src.Name, .Description = src.Description, .EditorTheme = src.EditorTheme,
                                               .IsBuiltIn = src.IsBuiltIn, .IsDefault = src.IsDefault, .IsEnabled = src.IsEnabled, .IsDark = src.IsDark, .IsExtended = src.IsExtended}
            Dim c_Back, c_Fore As String
            Dim brandingColors As ThemeColorValues
            Dim theme_Color As String

            If swatches Then
                ' The two setting keys name which theme colors serve as swatches. Built-in
                ' fallbacks are given both for the keys and for the color values.
                c_Back = Internals.AppSettings.GetString("Theme.Swatch.Back", "veldemex-theme-base-1-back-color")
                c_Fore = Internals.AppSettings.GetString("Theme.Swatch.Fore", "veldemex-theme-select-back-color")

                result.Swatches.Add(src.Colors.GetValue(c_Back, "#222222")) ' Back-color
                result.Swatches.Add(src.Colors.GetValue(c_Fore, "#DDDDDD")) ' Fore-color
            End If

            If setColors Then
                ' With allColors, custom colors take their dark or light default according to
                ' IsDark. Branding colors take the shared branding values. Both come ahead of the
                ' theme's own colors.
                If allColors Then
                    For Each item As ThemeColor In GetCustomColors()
                        theme_Color = If(src.IsDark, item.DarkValue, item.LightValue)

                        result.Colors.Add(SetHSL(ToThemeColorDTO(item, theme_Color)))
                    Next

                    brandingColors = ThemeColors.GetBrandingColorValues()

                    For Each item As ThemeColor In GetBrandingColors()
                        theme_Color = Nothing

                        If brandingColors.TryGetValue(item.ID, theme_Color) Then
                            result.Colors.Add(SetHSL(ToThemeColorDTO(item, theme_Color)))
                        Else
                            result.Colors.Add(SetHSL(ToThemeColorDTO(item)))
                        End If
                    Next
                End If

                For Each item As ThemeColor In GetThemeColors()
                    theme_Color = Nothing

                    If src.Colors.TryGetValue(item.ID, theme_Color) Then
                        result.Colors.Add(SetHSL(ToThemeColorDTO(item, theme_Color)))
                    Else
                        result.Colors.Add(SetHSL(ToThemeColorDTO(item)))
                    End If
                Next
            End If

            Return result
        End Function

        <Runtime.CompilerServices.Extension()>
        Friend Function ToThemeColorDTO(src As ThemeColor, Optional value As String = Nothing) As ThemeColorDTO
            If String.IsNullOrWhiteSpace(value) Then value = Nothing

            ' ID is filled from UniqueID, not from ID.
            Return New ThemeColorDTO With {.ID = src.UniqueID, .Group = src.Group, .Category = src.Category, .Name = src.Name, .Description = src.Description, .AllowTheme = src.AllowTheme, .AllowTransparent = src.AllowTransparent,
                                           .IsAssignable = src.IsAssignable, .IsCustom = src.IsCustom, .IsRequired = src.IsRequired, .Value = value}
        End Function

#Region " Private Methods "

        Private Function GetBrandingColors() As IEnumerable(Of ThemeColor)
            Return ThemeColors.GetBrandingColors().Values
        End Function

        Private Function GetCustomColors() As IEnumerable(Of ThemeColor)
            Return ThemeColors.GetCustomColors().Values
        End Function

        Private Function GetThemeColors() As IEnumerable(Of ThemeColor)
            Return ThemeColors.GetThemeColors().Values
        End Function

        Private Function SetHSL(color As ThemeColorDTO) As ThemeColorDTO
            color.HSL = ToHSL(color.Value)

            Return color
        End Function

        Private Function ToHSL(src As String) As HSLColorDTO
            Dim result As New HSLColorDTO()

            ' Blank values, "Transparent" and values not starting with "#", such as named colors,
            ' give an HSLColorDTO left at its defaults.
            If String.IsNullOrWhiteSpace(src) Then
                Return result
            End If

            If String.Equals(src, "Transparent", StringComparison.OrdinalIgnoreCase) Then
                Return result
            End If

            If Not (src(0) = "#"c) Then
                Return result
            End If

            ' Normalizes to "#RRGGBBAA". "#abc" becomes "#aabbccFF" and "#abcd" becomes
            ' "#aabbccdd". "#rrggbb" gains "FF" as full alpha, and other lengths give the default
            ' result.
            If src.Length = 4 Then
                src = "#" & src(1) & src(1) & src(2) & src(2) & src(3) & src(3) & "FF"
            ElseIf src.Length = 5 Then
                src = "#" & src(1) & src(1) & src(2) & src(2) & src(3) & src(3) & src(4) & src(4)
            ElseIf src.Length = 7 Then
                src += "FF"
            ElseIf src.Length = 9 Then
                ' Do nothing.
            Else
                Return result
            End If

            ' Convert.ToInt32 with base 16 throws FormatException on non-hex characters.
            Dim r As Single = Convert.ToInt32(src(1) & src(2), 16) / 255.0F
            Dim g As Single = Convert.ToInt32(src(3) & src(4), 16) / 255.0F
            Dim b As Single = Convert.ToInt32(src(5) & src(6), 16) / 255.0F
            Dim a As Single = Convert.ToInt32(src(7) & src(8), 16) / 255.0F
            Dim min As Single = Math.Min(r, Math.Min(g, b))
            Dim max As Single = Math.Max(r, Math.Max(g, b))
            Dim delta As Single = max - min

            Dim h As Single = 0
            Dim s As Single = 0
            Dim l As Single = (min + max) / 2.0F

            ' Grey values have delta 0, so hue and saturation stay 0 and no division by zero
            ' happens.
            If Not delta = 0.0F Then
                If r = max Then
                    h = (g - b) / delta

                ElseIf g = max Then
                    h = 2 + ((b - r) / delta)

                ElseIf b = max Then
                    h = 4 + ((r - g) / delta)

                End If

                ' The divisor depends on lightness. For "#FF0000", min is 0, max is 1 and l is
                ' 0.5, so the else branch gives s = 1/(2-1-0) = 1.
                If l < 0.5F Then
                    s = delta / (max + min)
                Else
                    s = delta / (2 - max - min)
                End If
            End If

            ' Hue sectors become degrees. For "#FF00FF", r is max and h = (0-1)/1 = -1, which
            ' gives -60, raised to 300 below.
            h = h * 60.0F

            If h < 0.0F Then h += 360.0F

            ' CInt rounds to the nearest integer, with halves going to even.
            result.H = CInt(h)
            result.S = CInt(s * 100.0F)
            result.L = CInt(l * 100.0F)
            ' Alpha stays a fraction. For example, "80" is 128/255, stored as 0.502.
            result.A = Math.Round(a, 3)

            Return result
        End Function

#End Region

    End Module
End Namespace
