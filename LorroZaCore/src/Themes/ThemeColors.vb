Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals
Imports LorroZa.Core.Settings
Imports System.Runtime.Serialization
Imports System.Xml.Linq

Namespace Themes
    ''' <summary>
    ''' Manages color information for the system.
    ''' </summary>
    <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.2/Core", ItemName:="Item", KeyName:="ID", ValueName:="Color")>
    Public NotInheritable Class ThemeColors
        Inherits Dictionary(Of String, ThemeColor)

        Private Const BRANDING_COLORS_ID As String = "theme.branding.colors"
        Private Const CUSTOM_COLORS_ID As String = "theme.custom.colors"

        Public Shared ReadOnly Lock As New Object()

        ''' <summary>
        ''' C'tor
        ''' </summary>
        Public Sub New()
            ' Keys compare case-insensitively, so the IDs "Accent" and "accent" are treated as the
            ' same entry.
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>
        ''' Gets the set of names for color values.
        ''' </summary>
        Public Function GetUniqueNames() As HashSet(Of String)
            ' This set uses the same case-insensitive rule as the parser's uniqueness check, so
            ' names differing only in case collapse to one entry.
            Dim uniqueNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each color As ThemeColor In Me.Values
                uniqueNames.Add(color.UniqueName)
            Next

            Return uniqueNames
        End Function

        ''' <summary>
        ''' Gets the set of branding colors.
        ''' </summary>
        Public Shared Function GetBrandingColors() As ThemeColors
            Return Cache.Instance.GetBrandingColors()
        End Function

        ''' <summary>
        ''' Gets the set of values for branding colors.
        ''' </summary>
        Public Shared Function GetBrandingColorValues() As ThemeColorValues
            SyncLock Lock
                Return Cache.Instance.GetBrandingColorValues()
            End SyncLock
        End Function

        ''' <summary>
        ''' Gets the set of custom colors.
        ''' </summary>
        Public Shared Function GetCustomColors() As ThemeColors
            SyncLock Lock
                Return Cache.Instance.GetCustomColors()
            End SyncLock
        End Function

        ''' <summary>
        ''' Gets the set of system (non-theme) colors.
        ''' </summary>
        Public Shared Function GetSystemColors() As ThemeColors
            Return Cache.Instance.GetSystemColors()
        End Function

        ''' <summary>
        ''' Gets the collection of theme colors.
        ''' </summary>
        Public Shared Function GetThemeColors() As ThemeColors
            Return Cache.Instance.GetThemeColors()
        End Function

        ''' <summary>
        ''' Sets the set of branding color values.
        ''' </summary>
        Public Shared Sub SetBrandingColorValues(values As ThemeColorValues)
            ' The setting is written before the cached values are dropped, so the next read
            ' reloads the new XML. Holding Lock across both steps stops a concurrent
            ' GetBrandingColorValues, which takes the same lock, from caching the old value
            ' between the write and the removal.
            SyncLock Lock
                Dim xml As String = ThemeColorValues.Format(values)

                SystemSetting.SetStringValue(BRANDING_COLORS_ID, xml)
                Cache.Instance.InvalidateBrandingValues()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Sets the collection of custom colors.
        ''' </summary>
        Public Shared Sub SetCustomColors(colors As ThemeColors)
            ' Same order and locking as SetBrandingColorValues: persist first, then drop the
            ' cached custom set while still holding Lock.
            SyncLock Lock
                ' A Nothing collection serializes to Nothing. FromXML reads a null or blank
                ' setting back as an empty collection, so clearing the custom colors this way
                ' round-trips to empty.
                Dim xml As String = ToXML(colors)

                SystemSetting.SetStringValue(CUSTOM_COLORS_ID, xml)
                Cache.Instance.InvalidateCustom()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Manages the Theme Colors document. As theme colors are very likely to be 
        ''' accessed repeatedly at the same time, quick access to the information is 
        ''' imperative.
        ''' </summary>
        Private NotInheritable Class Cache
            Inherits CacheManager

            ''' <summary>
            ''' One shared cache serves all callers, and its constructor is private so no second
            ''' instance can exist.
            ''' </summary>
            Friend Shared ReadOnly Property Instance As New Cache()

            '''' C'tor
            Private Sub New()
                ' The cache is constructed with a one-hour span: one hour, zero minutes, zero
                ' seconds.
                MyBase.New(New TimeSpan(1, 0, 0))
            End Sub

            ''' <summary>
            ''' Returns the set of branding colors.
            ''' </summary>
            Friend Function GetBrandingColors() As ThemeColors
                ' Every key is scoped by the ThemeColors type plus a distinct suffix, so the five
                ' cached sets never share a key.
                Dim key As String = GetBrandingKey()

                Return GetObject(key, Function()
                                          ' Any exception from parsing, such as a duplicate unique
                                          ' name, comes out of this factory to the caller.
                                          Return ThemeColors.Parse(Application.LoadDocument("BrandingColors.xml"))
                                      End Function)
            End Function

            ''' <summary>
            ''' Returns the set of branding color values.
            ''' </summary>
            Friend Function GetBrandingColorValues() As ThemeColorValues
                Dim key As String = GetBrandingValuesKey()

                Return GetObject(key, Function()
                                          ' The stored setting holds the XML produced by
                                          ' ThemeColorValues.Format in SetBrandingColorValues.
                                          Return ThemeColorValues.Parse(SystemSetting.GetStringValue(ThemeColors.BRANDING_COLORS_ID))
                                      End Function)
            End Function

            ''' <summary>
            ''' Returns the collection of custom colors.
            ''' </summary>
            Friend Function GetCustomColors() As ThemeColors
                Dim key As String = GetCustomKey()

                Return GetObject(key, Function()
                                          Return ThemeColors.FromXML(SystemSetting.GetStringValue(ThemeColors.CUSTOM_COLORS_ID))
                                      End Function)
            End Function

            ''' <summary>
            ''' Returns the collection of system colors.
            ''' </summary>
            Friend Function GetSystemColors() As ThemeColors
                Dim key As String = GetSystemKey()

                Return GetObject(key, Function()
                                          Return ThemeColors.Parse(Application.LoadDocument("SystemColors.xml"))
                                      End Function)
            End Function

            ''' <summary>
            ''' Gets the theme colors.
            ''' </summary>
            Friend Function GetThemeColors() As ThemeColors
                Dim key As String = GetThemeKey()

                Return GetObject(key, Function()
                                          Return ThemeColors.Parse(Application.LoadDocument("ThemeColors.xml"))
                                      End Function)
            End Function

            ''' <summary>
            ''' Invalidates the branding color values.
            ''' </summary>
            Friend Sub InvalidateBrandingValues()
                ' Only the two settings-backed sets are ever removed explicitly. The three
                ' document-based sets are reloaded only through the cache itself.
                SyncLock CacheLock
                    RemoveObject(GetBrandingValuesKey())
                End SyncLock
            End Sub

            ''' <summary>
            ''' Invalidates the set of custom colors.
            ''' </summary>
            Friend Sub InvalidateCustom()
                SyncLock CacheLock
                    RemoveObject(GetCustomKey())
                End SyncLock
            End Sub

            ''' <summary>
            ''' Returns the key used to identify the branding colors.
            ''' </summary>
            Private Function GetBrandingKey() As String
                Return GetKey(Of ThemeColors)("branding")
            End Function

            ''' <summary>
            ''' Returns the key used to identify the branding color values.
            ''' </summary>
            Private Function GetBrandingValuesKey() As String
                Return GetKey(Of ThemeColors)("brandingValues")
            End Function

            ''' <summary>
            ''' Returns the key used to identify the custom colors.
            ''' </summary>
            Private Function GetCustomKey() As String
                Return GetKey(Of ThemeColors)("custom")
            End Function

            ''' <summary>
            ''' Returns the key used to identify the system (non-theme) colors.
            ''' </summary>
            Private Function GetSystemKey() As String
                Return GetKey(Of ThemeColors)("system")
            End Function

            ''' <summary>
            ''' Returns the key used to identify the theme colors.
            ''' </summary>
            Private Function GetThemeKey() As String
                Return GetKey(Of ThemeColors)("theme")
            End Function

        End Class

#Region " SERIALIZATION "

        ''' <summary>
        ''' Loads a dictionary from a serialized version.
        ''' </summary>
        Private Shared Function FromXML(xml As String) As ThemeColors
            ' A blank or whitespace setting, as on first use, gives an empty collection instead of
            ' passing it to the deserializer.
            If String.IsNullOrWhiteSpace(xml) Then
                Return New ThemeColors()
            Else
                Return ContractSerializer.FromXML(Of ThemeColors)(xml)
            End If
        End Function

        ''' <summary>
        ''' Serializes the object into XML.
        ''' </summary>
        Private Shared Function ToXML(obj As ThemeColors) As String
            If (obj Is Nothing) Then
                Return Nothing
            Else
                Return ContractSerializer.ToXML(obj, False)
            End If
        End Function

#End Region

#Region " PARSING "

        ''' <summary>
        ''' Parses the specified document.
        ''' </summary>
        Private Shared Function Parse(doc As XDocument) As ThemeColors
            ' Each flag cascades from root to group to category to color. A level inherits its
            ' parent's value when its own attribute is missing or not a Boolean. For example, a
            ' root allowTheme="true" and a category allowTheme="false" give a color with no
            ' attribute AllowTheme = False.
            Dim colors As New ThemeColors()
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' The root has no parent, so every flag starts at False unless the root sets it.
            Dim allowTheme As Boolean = ThemeColors.ParseAllowTheme(doc.Root, False)
            Dim allowTransparent As Boolean = ThemeColors.ParseAllowTransparent(doc.Root, False)
            Dim isRequired As Boolean = ThemeColors.ParseRequired(doc.Root, False)
            Dim isAssignable As Boolean = ThemeColors.ParseAssignable(doc.Root, False)

            For Each eGroup As XElement In doc.Root.Elements("group")
                ' A missing name attribute yields Nothing rather than an error. The same is true
                ' for the category name.
                Dim groupName As String = eGroup.@name
                Dim groupAllowTheme As Boolean = ThemeColors.ParseAllowTheme(eGroup, allowTheme)
                Dim groupAllowTransparent As Boolean = ThemeColors.ParseAllowTransparent(eGroup, allowTransparent)
                Dim groupRequired As Boolean = ThemeColors.ParseRequired(eGroup, isRequired)
                Dim groupAssignable As Boolean = ThemeColors.ParseAssignable(eGroup, isAssignable)

                For Each eCategory As XElement In eGroup.Elements("category")
                    Dim catName As String = eCategory.@name
                    Dim catAllowTheme As Boolean = ThemeColors.ParseAllowTheme(eCategory, groupAllowTheme)
                    Dim catAllowTransparent As Boolean = ThemeColors.ParseAllowTransparent(eCategory, groupAllowTransparent)
                    Dim catRequired As Boolean = ThemeColors.ParseRequired(eCategory, groupRequired)
                    Dim catAssignable As Boolean = ThemeColors.ParseAssignable(eCategory, groupAssignable)

                    For Each eColor As XElement In eCategory.Elements("color")
                        Dim color As New ThemeColor() With {.ID = eColor.@id,
                                                            .Group = groupName,
                                                            .Category = catName,
                                                            .Name = eColor.Elements("name").GetString(Nothing),
                                                            .Description = eColor.Elements("desc").GetString(Nothing),
                                                            .AllowTheme = ThemeColors.ParseAllowTheme(eColor, catAllowTheme),
                                                            .AllowTransparent = ThemeColors.ParseAllowTransparent(eColor, catAllowTransparent),
                                                            .IsAssignable = ThemeColors.ParseAssignable(eColor, catAssignable),
                                                            .IsRequired = ThemeColors.ParseRequired(eColor, catRequired),
                                                            .Value = eColor.Elements("value").GetString(Nothing),
                                                            .DarkValue = eColor.Elements("dark").GetString(Nothing),
                                                            .LightValue = eColor.Elements("light").GetString(Nothing)}

                        ' Unique names are checked case-insensitively before the ID is inserted,
                        ' so a duplicate name reports "Not unique". A duplicate ID with distinct
                        ' names throws ArgumentException from Dictionary.Add instead. A color with
                        ' no id attribute has a null key, and Add rejects that with
                        ' ArgumentNullException.
                        If Not names.Add(color.UniqueName) Then
                            Throw New InvalidOperationException(String.Format("Not unique: {0}", color.UniqueName))
                        End If

                        colors.Add(color.ID, color)
                    Next
                Next
            Next

            Return colors
        End Function

        ''' <summary>
        ''' Parses the AllowTheme attribute.
        ''' </summary>
        Private Shared Function ParseAllowTheme(e As XElement, def As Boolean) As Boolean
            Return ThemeColors.ParseBoolean(e.@allowTheme, def)
        End Function

        ''' <summary>
        ''' Parses the AllowTransparent attribute.
        ''' </summary>
        Private Shared Function ParseAllowTransparent(e As XElement, def As Boolean) As Boolean
            Return ThemeColors.ParseBoolean(e.@allowTransparent, def)
        End Function

        ''' <summary>
        ''' Parses the Assignable attirbute.
        ''' </summary>
        Private Shared Function ParseAssignable(e As XElement, def As Boolean) As Boolean
            Return ThemeColors.ParseBoolean(e.@assignable, def)
        End Function

        ''' <summary>
        ''' Parses the Required attribute.
        ''' </summary>
        Private Shared Function ParseRequired(e As XElement, def As Boolean) As Boolean
            Return ThemeColors.ParseBoolean(e.@required, def)
        End Function

        ''' <summary>
        ''' Parses the specified Boolean string.
        ''' </summary>
        ''' <param name="text">The text to parse</param>
        ''' <param name="def">The default value to return, if the method fails to convert the text.</param>
        ''' <returns>The Boolean that was parsed, or the default if the parse failed.</returns>
        Private Shared Function ParseBoolean(text As String, def As Boolean) As Boolean
            Dim val As Boolean = False

            ' Boolean.TryParse accepts only "true" or "false", ignoring case and surrounding
            ' whitespace. Values such as "1", "yes", an empty string or a missing attribute fall
            ' back to def.
            If Not Boolean.TryParse(text, val) Then
                Return def
            Else
                Return val
            End If
        End Function

#End Region

    End Class

End Namespace
