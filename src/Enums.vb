Public Class Enums

    ''' <summary>
    ''' Types of value 1 or less get full rights; types above 1 have their rights parsed.
    ''' </summary>
    Public Enum AgentType
        Agent = 2
    End Enum

    Public Enum AgentLevel
        NotSet = 0
    End Enum

    ''' <summary>
    ''' 0 is kept for the key entry of Structures.Agent.TranslationsRight.
    ''' </summary>
    Public Enum Language
        eng = 1
    End Enum

End Class
