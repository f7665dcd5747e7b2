' SKELETON: to be written
Namespace gsqlcmd
    Friend Class CommandLineParameters
        Inherits Helpers.CommandLine
        Friend Enum ConnectionLocations
            [Default]
            Local
            User
            App
        End Enum
    End Class
End Namespace
