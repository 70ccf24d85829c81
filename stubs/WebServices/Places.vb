' The data both the geocoding and the postcodes.io stand-ins answer from: places.txt, read again
' on every request so a test can rely on a row as soon as it is added.
Imports System.IO

Public Class Place
    Public Name, Type, Latitude, Longitude, Town, County, Country As String
End Class

Module Places
    Private Function Key(s As String) As String
        Return Text.RegularExpressions.Regex.Replace(s, "[^A-Za-z0-9]", "").ToUpperInvariant
    End Function

    Public Function All() As List(Of Place)
        Return File.ReadAllLines(Path.Combine(Home, "places.txt")).
            Where(Function(l) l.Trim <> "" AndAlso Not l.StartsWith("#")).
            Select(Function(l) l.Split("|"c)).
            Select(Function(f) New Place With {.Name = f(0), .Type = f(1), .Latitude = f(2), .Longitude = f(3), .Town = f(4), .County = f(5), .Country = f(6)}).ToList
    End Function

    ''' <summary>The place of that name, preferring one in the given country; Nothing if none.</summary>
    Public Function Find(name As String, Optional country As String = "") As Place
        Dim matches = All().Where(Function(p) Key(p.Name) = Key(name)).ToList
        Return If(matches.FirstOrDefault(Function(p) p.Country = country), matches.FirstOrDefault)
    End Function
End Module
