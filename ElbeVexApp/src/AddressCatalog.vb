' Loads the list of Indian states, districts and cities from a JSON file in the application folder
' and cleans it into a sorted tree. AddressState and AddressDistrict mirror the JSON shape. If the
' file is missing, unreadable, null or an empty array, the service logs any exception and returns
' a small built-in catalog, so callers always get a non-empty list.
Imports Newtonsoft.Json

''' <summary>
''' The lowercase property names match the JSON keys. The list initialisers only cover keys that are
''' absent, and an explicit null in the JSON is handled during normalisation instead.
''' </summary>
Public Class AddressState
    Public Property state As String = String.Empty
    Public Property districts As List(Of AddressDistrict) = New List(Of AddressDistrict)()
End Class

Public Class AddressDistrict
    Public Property district As String = String.Empty
    Public Property cities As List(Of String) = New List(Of String)()
End Class

Public NotInheritable Class AddressCatalogService
    ''' <summary>
    ''' Resolved against AppContext.BaseDirectory, so the result does not depend on the process's
    ''' current directory.
    ''' </summary>
    Private Const CatalogRelativePath As String = "Assets\AddressCatalog\india_locations.json"

    ''' <summary>
    ''' The private constructor stops the class from being created; all of its members are Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function LoadIndiaLocations() As List(Of AddressState)
        Try
            Dim catalogPath = System.IO.Path.Combine(System.AppContext.BaseDirectory, CatalogRelativePath)
            If System.IO.File.Exists(catalogPath) Then
                Dim content = System.IO.File.ReadAllText(catalogPath)
                Dim locations = JsonConvert.DeserializeObject(Of List(Of AddressState))(content)
                ' JSON "null" or "[]" skips normalisation and falls through to the fallback.
                If locations IsNot Nothing AndAlso locations.Count > 0 Then
                    Return NormalizeCatalog(locations)
                End If
            End If
        Catch ex As System.Exception
            ' Read and parse errors are logged rather than thrown, and control then continues to
            ' the fallback.
            Global.ElbeVex.Core.LoggingProvider.LogException(ex, "AddressCatalogService.LoadIndiaLocations")
        End Try

        Return GetFallbackCatalog()
    End Function

    ''' <summary>
    ''' Drops null or blank states, districts and cities, trims every name and sorts each level.
    ''' Only cities are de-duplicated, case-insensitively, with the first occurrence kept. For
    ''' example, cities " Pune", "pune" and "" become just "Pune". Duplicate state or district names
    ''' stay as they are.
    ''' </summary>
    Private Shared Function NormalizeCatalog(catalog As List(Of AddressState)) As List(Of AddressState)
        Return catalog _
            .Where(Function(s) s IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(s.state)) _
            .Select(Function(s)
                        ' A new object is built instead of changing the input, so the deserialized
                        ' list is left untouched.
                        Dim normalizedState = New AddressState With {
                            .state = s.state.Trim(),
                            .districts = (If(s.districts, New List(Of AddressDistrict)()) _
                                .Where(Function(d) d IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(d.district)) _
                                .Select(Function(d)
                                            Dim normalizedDistrict = New AddressDistrict With {
                                                .district = d.district.Trim(),
                                                .cities = (If(d.cities, New List(Of String)()) _
                                                    .Where(Function(c) Not String.IsNullOrWhiteSpace(c)) _
                                                    .Select(Function(c) c.Trim()) _
                                                    .Distinct(StringComparer.OrdinalIgnoreCase) _
                                                    .OrderBy(Function(c) c) _
                                                    .ToList())
                                            }

                                            Return normalizedDistrict
                                        End Function) _
                                .OrderBy(Function(d) d.district) _
                                .ToList())
                        }

                        Return normalizedState
                    End Function) _
            .OrderBy(Function(s) s.state) _
            .ToList()
    End Function

    ''' <summary>
    ''' A new list is built on each call, so a caller that edits its copy does not affect later
    ''' calls. This catalog is not passed through NormalizeCatalog.
    ''' </summary>
    Private Shared Function GetFallbackCatalog() As List(Of AddressState)
        Return New List(Of AddressState) From {
            New AddressState With {
                .state = "Maharashtra",
                .districts = New List(Of AddressDistrict) From {
                    New AddressDistrict With {.district = "Mumbai City", .cities = New List(Of String) From {"Mumbai"}},
                    New AddressDistrict With {.district = "Pune", .cities = New List(Of String) From {"Pune", "Pimpri-Chinchwad"}}
                }
            }
        }
    End Function
End Class
