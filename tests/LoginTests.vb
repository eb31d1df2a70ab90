''' <summary>
''' Checks the login sheet: a successful login lands on Sheet2, records the operator in two cells
''' and one journal row, and clears the password cell, while a blank name or wrong password stays on
''' Sheet1.
''' </summary>
Public Class LoginTests
    <Fact>
    Public Sub AdminLogsInAndLandsOnTheMainPage()
        Fresh()
        Assert.Equal("Sheet2", Host.App.ActiveSheet.Name)
        Assert.Equal("当前操作员：admin", Cell("Sheet2", "B1"))
        Assert.Equal("admin", Cell("Sheet3", "C1"))
        Assert.Null(Cell("Sheet1", "I11"))
        Assert.Equal(1L, Q("SELECT count(*) FROM 系统日志 WHERE 操作员='admin' AND 日志内容='登录系统'"))
    End Sub

    <Fact>
    Public Sub EmptyNameAndWrongPasswordAreRefused()
        Fresh(False)
        Run("click <%登录%>")
        Run("type I9 admin", "type I11 nope", "click <%登录%>")
        Assert.Equal({"用户名不能为空！", "登录失败！请检查账号是否正确"}, Said)
        Assert.Equal("Sheet1", Host.App.ActiveSheet.Name)
    End Sub
End Class
