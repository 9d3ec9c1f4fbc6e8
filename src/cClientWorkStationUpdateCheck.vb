''' <summary>
''' Declares an empty class with no members or behaviour.
''' </summary>
Class cClientWorkStationUpdateCheck


End Class
