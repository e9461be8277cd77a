''' <summary>
''' Checks how Structures.Agent, SMTP and UploadFile read their arguments: an agent's rights,
''' schemes and translation rights from separated text depending on its type, the SMTP port default,
''' and an upload's name, type, id and size.
''' </summary>
Public Class StructuresTests

    <Fact>
    Public Sub AgentParsesRightsSchemesAndTranslations()
        ' Rights split at ';' into numbers; translation entries split at ';' and their fields at
        ' ','. The entry starting with x is not kept.
        Dim a As New Structures.Agent("g", Enums.AgentType.Agent, "1;2;3", "KEY,True,True,False;3,True,False,True;x,True", "Ann", "Lee", "a@b.c", Now, "", 7, "Co", Enums.Language.eng)
        Assert.Equal(New Object() {1, 2, 3}, a.Rights.ToArray())
        Assert.Equal("Ann Lee", a.Name)
        Assert.Equal(2, a.TranslationsRights.Count)
        Assert.True(a.TranslationsRights(0).IsKey AndAlso a.TranslationsRights(0).Write AndAlso Not a.TranslationsRights(0).Delete)
        Assert.Equal(3, CInt(a.TranslationsRights(1).LanguageCode))
        ' The fields after the language are read, write and delete, so 3,True,False,True gives
        ' Read, no Write, and Delete.
        Assert.True(a.TranslationsRights(1).Read AndAlso Not a.TranslationsRights(1).Write AndAlso a.TranslationsRights(1).Delete)

        ' In this shorter form the fourth text holds schemes, and empty rights give an empty list.
        Dim s As New Structures.Agent("g", Enums.AgentType.Agent, "", "a;b", "Ann", "Lee", "", Now)
        Assert.Empty(s.Rights)
        Assert.Equal(New Object() {"a", "b"}, s.Schemes.ToArray())

        ' Nothing as the translations text gives an empty list.
        Dim l As New Structures.Agent("g", Enums.AgentType.Agent, Enums.AgentLevel.NotSet, "4", Nothing, "", "", "", Now, "", 0, "", Enums.Language.eng)
        Assert.Equal(New Object() {4}, l.Rights.ToArray())
        Assert.Empty(l.TranslationsRights)
        Assert.True(New Structures.Agent("g", Enums.AgentType.Agent, Enums.AgentLevel.NotSet, "", "5,False,False,True", "", "", "", Now, "", 0, "", Enums.Language.eng).TranslationsRights(0).Delete)
    End Sub

    <Fact>
    Public Sub LowTypesGetTheFullRightsKeyEntry()
        ' Type 1 is 1 or less, so the rights text is ignored and the translations become one key
        ' entry with every right and language 0.
        Dim a As New Structures.Agent("g", CType(1, Enums.AgentType), "1;2", "3,True", "", "", "", Now, "", 0, "", Enums.Language.eng)
        Assert.Empty(a.Rights)
        Dim key = Assert.Single(a.TranslationsRights)
        Assert.True(key.IsKey AndAlso key.Read AndAlso key.Write AndAlso key.Delete)
        Assert.Equal(0, CInt(key.LanguageCode))
        Assert.Empty(New Structures.Agent("g", CType(0, Enums.AgentType), "1", "a", "", "", "", Now).Schemes)
    End Sub

    <Fact>
    Public Sub SmtpFallsBackToPort25()
        ' Port 0 falls back to 25, while 587 is kept.
        Assert.Equal(25, New Structures.SMTP("h", 0, False, "", "", "", "").Port)
        Assert.Equal(587, New Structures.SMTP("h", 587, True, "", "", "", "").Port)
    End Sub

    <Fact>
    Public Sub UploadFileNameTypeGuidAndSize()
        ' Only the directory before the backslash is cut and the inner dots stay; the type comes
        ' from the last extension, whatever its case.
        Dim f As New Structures.UploadFile("", "C:\scans\scan.final.PDF", "", {1, 2, 3}, Nothing)
        Assert.Equal("scan.final.PDF", f.FileName)
        Assert.Equal(Structures.UploadFile.FileTypes.pdf, f.FileType)
        Assert.Equal(32, f.GUID.Length)
        Assert.Equal(3, f.FileSize)
        ' A given extension decides over the one in the name.
        Assert.Equal(Structures.UploadFile.FileTypes.jpg, New Structures.UploadFile("id", "a.png", ".JPG").FileType)
        Assert.Equal(Structures.UploadFile.FileTypes.NotSet, New Structures.UploadFile("id", "readme", "").FileType)
        Assert.Equal(Structures.UploadFile.FileTypes.NotSet, New Structures.UploadFile("id", "a.exe", "").FileType)
        Assert.Equal("dir/a.zip", New Structures.UploadFile("id", "dir/a.zip", "").FileName)
    End Sub

End Class
