' Declares an empty class, importing the TMDbLib client, search and TV show namespaces.
Imports TMDbLib.Client
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.TvShows

Public Class winTelevision

End Class
