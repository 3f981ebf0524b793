' Turns a list of raw usernames into a set of distinct email addresses, and searches the local
' machine or Active Directory for users to pick from. For each username,
' ResolveRecipientEmailAddresses tries a fixed chain of sources and stops at the first one that
' gives a valid address: the text itself, a stored user record, a MicrosoftAccount prefix, an
' Active Directory search, the local machine account store, then the current Windows identity. The
' lookup probes load System.DirectoryServices types by reflection, so a missing assembly turns
' into an empty result instead of an exception. The search methods bind those types directly and
' return ADUserResult lists. SearchDirectoryUsers and FindDirectoryUser choose between the two
' directory searches from the UserDirectorySource setting, and UsernamesMatch ties results back to
' the input by comparing bare account names.
Imports System.Reflection
Imports System.Security.Claims
Imports System.Security.Principal

''' <summary>
''' Holds no state: every member is Shared and reads its settings from AdministrationManager on each
''' call, so setting changes take effect on the next call.
''' </summary>
Public Class EmailResolver

    ''' <summary>
    ''' Resolves a collection of raw usernames into a HashSet of distinct email addresses.
    ''' Each username is resolved through a multi-step pipeline:
    '''   1. If the value is already a valid email address, use it directly.
    '''   2. Look up the user record in the UserData repository and use its Email field.
    '''   3. If the value uses the explicit Microsoft Account prefix, extract the email from it.
    '''   4. Probe AD via DirectoryServices.DirectorySearcher.
    '''   5. Probe the local machine AccountManagement context for the account's email or UPN.
    '''   6. Probe the current Windows identity for a matching name or email claim.
    ''' Logs a debug summary at the end.
    ''' </summary>
    Public Shared Function ResolveRecipientEmailAddresses(usernames As IEnumerable(Of String)) As HashSet(Of String)
        Dim resolvedEmails As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If usernames Is Nothing Then
            Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: input usernames is Nothing")
            Return resolvedEmails
        End If

        Dim allUsers As List(Of UserData)
        Try
            ' The user list is loaded once per call rather than once per username. If loading
            ' fails, the empty list below makes step 2 never match, and the directory probes still
            ' run.
            allUsers = AdministrationManager.GetUsers()
            Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: loaded users count=" & allUsers.Count.ToString())
        Catch ex As Exception
            allUsers = New List(Of UserData)()
            Logger.Log.Warn("EmailResolver.ResolveRecipientEmailAddresses: failed to load users", ex)
        End Try

        For Each rawUsername In usernames
            ' A Nothing entry becomes empty text, and trimming lets " jdoe " match like "jdoe".
            ' Blank entries are skipped silently, with no unresolved warning.
            Dim username = If(rawUsername, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(username) Then
                Continue For
            End If

            Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: processing=[" & username & "]")

            ' ── 1. Already a valid email address ────────────────────────────────────────────────────────────────────────────
            If GlobalUtility.IsValidEmail(username) Then
                resolvedEmails.Add(username)
                Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: already a valid email -> [" & username & "]")
                Continue For
            End If

            ' ── 2. Check UserData repository ────────────────────────────────────────────────────────────────────────────────
            Dim resolvedUsername = username
            Dim userDataEmail = String.Empty
            Try
                ' Takes the first enabled record whose name matches under UsernamesMatch, so a
                ' disabled record's email is never used. When several records match, the order
                ' GetUsers returns decides which one wins.
                Dim matchedUser = allUsers.FirstOrDefault(
                    Function(u) u IsNot Nothing _
                        AndAlso UsernamesMatch(u.Username, username) _
                        AndAlso Not u.Disabled)
                If matchedUser IsNot Nothing Then
                    ' A stored email is used only if it validates after trimming. A record with an
                    ' invalid email still supplies its username to the later probes.
                    If Not String.IsNullOrWhiteSpace(matchedUser.Email) AndAlso GlobalUtility.IsValidEmail(matchedUser.Email.Trim()) Then
                        userDataEmail = matchedUser.Email.Trim()
                    End If
                    If Not String.IsNullOrWhiteSpace(matchedUser.Username) Then
                        resolvedUsername = matchedUser.Username.Trim()
                        Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: matched to user record [" & resolvedUsername & "]")
                    End If
                End If
            Catch ex As Exception
                ' A matching failure is logged and the remaining probes continue with the original
                ' input as resolvedUsername.
                Logger.Log.Warn("EmailResolver.ResolveRecipientEmailAddresses: error matching user [" & username & "]", ex)
            End Try

            If Not String.IsNullOrWhiteSpace(userDataEmail) Then
                resolvedEmails.Add(userDataEmail)
                Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: user record email [" & userDataEmail & "] for [" & username & "]")
                Continue For
            End If

            ' ── 3. Explicit Microsoft Account identity format ────────────────────────────────────────────────────────────────
            If resolvedUsername.StartsWith("MicrosoftAccount\", StringComparison.OrdinalIgnoreCase) Then
                Dim msAccountEmail = resolvedUsername.Substring("MicrosoftAccount\".Length).Trim()
                If GlobalUtility.IsValidEmail(msAccountEmail) Then
                    resolvedEmails.Add(msAccountEmail)
                    Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: MicrosoftAccount email [" & msAccountEmail & "]")
                    Continue For
                End If
            End If

            ' ── 4. AD DirectorySearcher probe ───────────────────────────────────────────────────────────────────────────────
            Dim adEmail = TryResolveEmailFromActiveDirectory(resolvedUsername)
            If Not String.IsNullOrWhiteSpace(adEmail) Then
                resolvedEmails.Add(adEmail)
                Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: AD email [" & adEmail & "] for [" & username & "]")
                Continue For
            End If

            ' ── 5. Local machine account probe ──────────────────────────────────────────────────────────────────────────────
            Dim machineEmail = TryResolveEmailFromLocalMachineAccount(resolvedUsername)
            If Not String.IsNullOrWhiteSpace(machineEmail) Then
                resolvedEmails.Add(machineEmail)
                Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: local machine account email [" & machineEmail & "] for [" & username & "]")
                Continue For
            End If

            ' ── 6. Current Windows identity probe ───────────────────────────────────────────────────────────────────────────
            Dim identityEmail = TryResolveEmailFromCurrentWindowsIdentity(resolvedUsername)
            If Not String.IsNullOrWhiteSpace(identityEmail) Then
                resolvedEmails.Add(identityEmail)
                Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: Windows identity email [" & identityEmail & "] for [" & username & "]")
                Continue For
            End If

            ' Reached only when every probe returned empty. Nothing is added, so the returned set
            ' can be smaller than the input.
            Logger.Log.Warn("EmailResolver.ResolveRecipientEmailAddresses: unable to resolve email for [" & username & "]")
        Next

        Logger.Log.Debug("EmailResolver.ResolveRecipientEmailAddresses: resolved count=" & resolvedEmails.Count.ToString())
        Return resolvedEmails
    End Function

    ' ─── AD lookup ────────────────────────────────────────────────────────────────────────────────────────
    Private Shared Function TryResolveEmailFromActiveDirectory(username As String) As String
        ' Returns the first value of the configured mail attribute for a matching directory user,
        ' falling back to userPrincipalName. A value counts only if it passes IsValidEmail. A
        ' disabled lookup, missing types, no match or any exception all give empty text.
        If String.IsNullOrWhiteSpace(username) Then
            Return String.Empty
        End If

        Dim enableAdLookup = AdministrationManager.GetSettingValue("ActiveDirectory", "EnableActiveDirectoryLookup", "true")
        Dim adLookupEnabled = True
        ' Boolean.TryParse sets its output to False when parsing fails, so the reset keeps the
        ' lookup on for text such as "yes". Only text that parses as False turns it off.
        If Not Boolean.TryParse(enableAdLookup, adLookupEnabled) Then
            adLookupEnabled = True
        End If
        If Not adLookupEnabled Then
            Logger.Log.Debug("EmailResolver.TryResolveEmailFromActiveDirectory: AD lookup disabled by settings")
            Return String.Empty
        End If

        ' Declared outside the Try so the Finally block can dispose whichever of the three objects
        ' were actually created before a failure.
        Dim rootDseEntry As Object = Nothing
        Dim searchRoot As Object = Nothing
        Dim searcher As Object = Nothing
        Try
            ' With throwOnError False, Type.GetType returns Nothing when the assembly or type
            ' cannot be loaded, which the check below turns into an empty result.
            Dim directoryEntryType = Type.GetType("System.DirectoryServices.DirectoryEntry, System.DirectoryServices, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", False)
            Dim directorySearcherType = Type.GetType("System.DirectoryServices.DirectorySearcher, System.DirectoryServices, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", False)

            If directoryEntryType Is Nothing OrElse directorySearcherType Is Nothing Then
                Logger.Log.Debug("EmailResolver.TryResolveEmailFromActiveDirectory: System.DirectoryServices not available")
                Return String.Empty
            End If

            Dim normalizedUsername = username.Trim()
            Dim userNamePart = normalizedUsername
            Dim upnPart = normalizedUsername
            ' "CORP\jdoe" gives userNamePart "jdoe" for the sAMAccountName test, while upnPart
            ' keeps the whole text. A trailing backslash, as in "CORP\", leaves userNamePart as
            ' the full text.
            Dim slashIndex = normalizedUsername.LastIndexOf("\"c)
            If slashIndex >= 0 AndAlso slashIndex < normalizedUsername.Length - 1 Then
                userNamePart = normalizedUsername.Substring(slashIndex + 1)
            End If

            Dim searchRootPath = AdministrationManager.GetSettingValue("ActiveDirectory", "ActiveDirectoryLdapPath", "")
            Dim mailAttribute = AdministrationManager.GetSettingValue("ActiveDirectory", "ActiveDirectoryMailAttribute", "mail")
            ' A blank configured attribute name falls back to "mail", so the attribute lookup
            ' below always has a name to request.
            If String.IsNullOrWhiteSpace(mailAttribute) Then
                mailAttribute = "mail"
            End If

            ' If no LDAP path is configured, discover one from RootDSE
            If String.IsNullOrWhiteSpace(searchRootPath) Then
                rootDseEntry = Activator.CreateInstance(directoryEntryType, New Object() {"LDAP://RootDSE"})
                ' Reads Properties("defaultNamingContext") and then its first value through the
                ' Item indexers. A missing property or blank value returns empty text, and the
                ' Finally block still disposes rootDseEntry.
                Dim rootDseProps = rootDseEntry.GetType().GetProperty("Properties", BindingFlags.Public Or BindingFlags.Instance).GetValue(rootDseEntry)
                Dim rootDseProp = rootDseProps.GetType().InvokeMember("Item", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty, Nothing, rootDseProps, New Object() {"defaultNamingContext"})
                If rootDseProp Is Nothing Then
                    Return String.Empty
                End If
                Dim dnValue = If(rootDseProp.GetType().InvokeMember("Item", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty, Nothing, rootDseProp, New Object() {0}), String.Empty).ToString()
                If String.IsNullOrWhiteSpace(dnValue) Then
                    Return String.Empty
                End If
                searchRootPath = "LDAP://" & dnValue
            End If

            Dim adSearchTimeoutSeconds = GetActiveDirectorySearchTimeoutSeconds()
            searchRoot = Activator.CreateInstance(directoryEntryType, New Object() {searchRootPath})
            searcher = Activator.CreateInstance(directorySearcherType, New Object() {searchRoot})
            directorySearcherType.GetProperty("PageSize").SetValue(searcher, 100)
            Dim adTimeout = TimeSpan.FromSeconds(adSearchTimeoutSeconds)
            ' Both the client timeout and the server time limit take the same number of seconds, 5
            ' unless configured. Each is set only if the property exists and is writable.
            Dim clientTimeoutProp = directorySearcherType.GetProperty("ClientTimeout")
            If clientTimeoutProp IsNot Nothing AndAlso clientTimeoutProp.CanWrite Then
                clientTimeoutProp.SetValue(searcher, adTimeout)
            End If
            Dim serverTimeLimitProp = directorySearcherType.GetProperty("ServerTimeLimit")
            If serverTimeLimitProp IsNot Nothing AndAlso serverTimeLimitProp.CanWrite Then
                serverTimeLimitProp.SetValue(searcher, adTimeout)
            End If
            Logger.Log.Debug("EmailResolver.TryResolveEmailFromActiveDirectory: searchRootPath=[" & searchRootPath & "], timeoutSeconds=" & adSearchTimeoutSeconds.ToString())

            ' Only the mail attribute and userPrincipalName are requested, which are the only two
            ' values read from the result below.
            Dim propsToLoad = directorySearcherType.GetProperty("PropertiesToLoad").GetValue(searcher)
            propsToLoad.GetType().InvokeMember("Add", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.InvokeMethod, Nothing, propsToLoad, New Object() {mailAttribute})
            propsToLoad.GetType().InvokeMember("Add", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.InvokeMethod, Nothing, propsToLoad, New Object() {"userPrincipalName"})

            Dim samFilterValue = EscapeLdapFilterValue(userNamePart)
            Dim upnFilterValue = EscapeLdapFilterValue(upnPart)
            ' Matches a person user whose sAMAccountName equals the bare name or whose
            ' userPrincipalName equals the full text. For "CORP\jdoe", the filter tests
            ' sAMAccountName=jdoe and userPrincipalName=CORP\5cjdoe, because the backslash is
            ' escaped.
            Dim ldapFilter = "(&(objectCategory=person)(objectClass=user)(|(sAMAccountName=" & samFilterValue & ")(userPrincipalName=" & upnFilterValue & ")))"
            directorySearcherType.GetProperty("Filter").SetValue(searcher, ldapFilter)

            ' FindOne returns the first match or Nothing. With no match, the method returns empty
            ' text.
            Dim foundResult = directorySearcherType.GetMethod("FindOne").Invoke(searcher, Nothing)
            If foundResult Is Nothing Then
                Return String.Empty
            End If

            Dim resultProperties = foundResult.GetType().GetProperty("Properties").GetValue(foundResult)
            Dim mailProp = resultProperties.GetType().InvokeMember("Item", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty, Nothing, resultProperties, New Object() {mailAttribute})
            If mailProp IsNot Nothing Then
                ' The value count is read by reflection and parsed from its text, so a missing or
                ' non-numeric count is treated as 0 and the attribute is skipped.
                Dim mailCountObj = mailProp.GetType().GetProperty("Count").GetValue(mailProp)
                Dim mailCount = 0
                Integer.TryParse((If(mailCountObj Is Nothing, "0", mailCountObj.ToString())), mailCount)
                If mailCount > 0 Then
                    ' Only the first value is used. If it is not a valid email, control moves on
                    ' to the userPrincipalName check instead of returning.
                    Dim mailValue = If(mailProp.GetType().InvokeMember("Item", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty, Nothing, mailProp, New Object() {0}), String.Empty).ToString().Trim()
                    If GlobalUtility.IsValidEmail(mailValue) Then
                        Return mailValue
                    End If
                End If
            End If

            Dim upnProp = resultProperties.GetType().InvokeMember("Item", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty, Nothing, resultProperties, New Object() {"userPrincipalName"})
            If upnProp IsNot Nothing Then
                Dim upnCountObj = upnProp.GetType().GetProperty("Count").GetValue(upnProp)
                Dim upnCount = 0
                Integer.TryParse((If(upnCountObj Is Nothing, "0", upnCountObj.ToString())), upnCount)
                If upnCount > 0 Then
                    Dim upnValue = If(upnProp.GetType().InvokeMember("Item", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty, Nothing, upnProp, New Object() {0}), String.Empty).ToString().Trim()
                    If GlobalUtility.IsValidEmail(upnValue) Then
                        Return upnValue
                    End If
                End If
            End If
        Catch ex As Exception
            ' Connection errors, timeouts and reflection failures all end here at Debug level, and
            ' the method returns empty text below.
            Logger.Log.Debug("EmailResolver.TryResolveEmailFromActiveDirectory: lookup failed for [" & username & "] - " & ex.Message)
        Finally
            ' The searcher does not dispose its search root, so each object is disposed here.
            Try
                ' Disposes in the order searcher, search root, then RootDSE. The empty Catch keeps
                ' a disposal error from escaping the Finally block and replacing the method's
                ' result.
                For Each created In {searcher, searchRoot, rootDseEntry}
                    If created IsNot Nothing Then DirectCast(created, IDisposable).Dispose()
                Next
            Catch
            End Try
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Looks up a local machine account by bare account name through AccountManagement, loaded by
    ''' reflection. Returns its EmailAddress, else its UserPrincipalName, whichever first passes
    ''' IsValidEmail, or empty text.
    ''' </summary>
    Private Shared Function TryResolveEmailFromLocalMachineAccount(username As String) As String
        If String.IsNullOrWhiteSpace(username) Then
            Return String.Empty
        End If

        Try
            ' One assembly-qualified suffix is shared by the four type lookups below, so they all
            ' resolve against the same assembly.
            Dim accountManagementAssembly = "System.DirectoryServices.AccountManagement, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"

            Dim principalContextType = Type.GetType("System.DirectoryServices.AccountManagement.PrincipalContext, " & accountManagementAssembly, False)
            Dim userPrincipalType = Type.GetType("System.DirectoryServices.AccountManagement.UserPrincipal, " & accountManagementAssembly, False)
            Dim contextTypeEnumType = Type.GetType("System.DirectoryServices.AccountManagement.ContextType, " & accountManagementAssembly, False)
            Dim identityTypeEnumType = Type.GetType("System.DirectoryServices.AccountManagement.IdentityType, " & accountManagementAssembly, False)

            ' If any of the four types is missing, no lookup is attempted.
            If principalContextType Is Nothing OrElse userPrincipalType Is Nothing OrElse contextTypeEnumType Is Nothing OrElse identityTypeEnumType Is Nothing Then
                Logger.Log.Debug("EmailResolver.TryResolveEmailFromLocalMachineAccount: AccountManagement types not available")
                Return String.Empty
            End If

            ' The enum values are parsed by name so that no compile-time reference to the enum
            ' types is needed.
            Dim localMachineContextType = [Enum].Parse(contextTypeEnumType, "Machine")
            Dim samIdentityType = [Enum].Parse(identityTypeEnumType, "SamAccountName")

            Dim identityValue = username
            Dim slashIndex = username.LastIndexOf("\"c)
            If slashIndex >= 0 AndAlso slashIndex < username.Length - 1 Then
                identityValue = username.Substring(slashIndex + 1)
            End If

            Dim atIndex = identityValue.IndexOf("@"c)
            If atIndex > 0 Then
                identityValue = identityValue.Substring(0, atIndex)
            End If

            If String.IsNullOrWhiteSpace(identityValue) Then
                Return String.Empty
            End If

            ' The machine context is disposed in the inner Finally block, which also runs on the
            ' early returns inside it.
            Dim principalContext = Activator.CreateInstance(principalContextType, New Object() {localMachineContextType})
            Try
                ' The FindByIdentity overload is picked by its exact parameter types. If GetMethod
                ' finds nothing, the Invoke on Nothing throws and the outer Catch returns empty
                ' text.
                Dim userPrincipal = userPrincipalType.GetMethod("FindByIdentity", New Type() {principalContextType, identityTypeEnumType, GetType(String)}).Invoke(Nothing, New Object() {principalContext, samIdentityType, identityValue})

                If userPrincipal Is Nothing Then
                    Return String.Empty
                End If

                ' EmailAddress is tried before UserPrincipalName, and each must validate after
                ' trimming.
                Dim emailPropertyInfo = userPrincipalType.GetProperty("EmailAddress")
                If emailPropertyInfo IsNot Nothing Then
                    Dim email = If(emailPropertyInfo.GetValue(userPrincipal), String.Empty).ToString().Trim()
                    If GlobalUtility.IsValidEmail(email) Then
                        Logger.Log.Debug("EmailResolver.TryResolveEmailFromLocalMachineAccount: found email [" & email & "] for [" & username & "]")
                        Return email
                    End If
                End If

                Dim upnPropertyInfo = userPrincipalType.GetProperty("UserPrincipalName")
                If upnPropertyInfo IsNot Nothing Then
                    Dim upn = If(upnPropertyInfo.GetValue(userPrincipal), String.Empty).ToString().Trim()
                    If GlobalUtility.IsValidEmail(upn) Then
                        Logger.Log.Debug("EmailResolver.TryResolveEmailFromLocalMachineAccount: found UPN [" & upn & "] for [" & username & "]")
                        Return upn
                    End If
                End If
            Finally
                Try
                    DirectCast(principalContext, IDisposable).Dispose()
                Catch
                End Try
            End Try
        Catch ex As Exception
            ' Every failure, including reflection errors, is logged at Debug level and gives empty
            ' text below.
            Logger.Log.Debug("EmailResolver.TryResolveEmailFromLocalMachineAccount: failed for [" & username & "] - " & ex.Message)
        End Try

        Return String.Empty
    End Function

    ' ─── Current Windows identity probe ─────────────────────────────────────────────────────────────────────────────
    Private Shared Function TryResolveEmailFromCurrentWindowsIdentity(username As String) As String
        ' Can only succeed for the account this process runs as. For any other username, the name
        ' check below returns empty text.
        If String.IsNullOrWhiteSpace(username) Then
            Return String.Empty
        End If

        Dim currentIdentity As WindowsIdentity = Nothing
        Try
            currentIdentity = WindowsIdentity.GetCurrent()
            If currentIdentity Is Nothing OrElse String.IsNullOrWhiteSpace(currentIdentity.Name) Then
                Return String.Empty
            End If

            ' "CORP\svc" and "svc" match here, because UsernamesMatch compares bare account names.
            If Not UsernamesMatch(currentIdentity.Name, username) Then
                Return String.Empty
            End If

            Dim identityName = currentIdentity.Name.Trim()
            ' A MicrosoftAccount process identity yields its email directly, before the claims are
            ' scanned.
            If identityName.StartsWith("MicrosoftAccount\", StringComparison.OrdinalIgnoreCase) Then
                Dim msEmail = identityName.Substring("MicrosoftAccount\".Length).Trim()
                If GlobalUtility.IsValidEmail(msEmail) Then
                    Return msEmail
                End If
            End If

            ' Claims are scanned in order. The first non-blank claim whose type ends in
            ' "/emailaddress" or "/upn" and whose value validates is returned.
            For Each claim As Claim In currentIdentity.Claims
                If Not String.IsNullOrWhiteSpace(claim.Value) Then
                    Dim claimType = If(claim.Type, String.Empty).ToLowerInvariant()
                    If claimType.EndsWith("/emailaddress") OrElse claimType.EndsWith("/upn") OrElse
                       claimType = "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/emailaddress" OrElse
                       claimType = "http://schemas.xmlsoap.org/ws/2005/05/identity/claims/upn" Then
                        Dim claimEmail = claim.Value.Trim()
                        If GlobalUtility.IsValidEmail(claimEmail) Then
                            Logger.Log.Debug("EmailResolver.TryResolveEmailFromCurrentWindowsIdentity: found claim email [" & claimEmail & "] for [" & username & "] (claim type: " & claim.Type & ")")
                            Return claimEmail
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Logger.Log.Debug("EmailResolver.TryResolveEmailFromCurrentWindowsIdentity: failed for [" & username & "] - " & ex.Message)
        Finally
            ' The identity is disposed here on every path, including the returns inside the Try.
            If currentIdentity IsNot Nothing Then currentIdentity.Dispose()
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' A positive integer setting is used as-is. "0", "-2", "" or "abc" all give the default of 5.
    ''' </summary>
    Private Shared Function GetActiveDirectorySearchTimeoutSeconds() As Integer
        Dim configuredSeconds = AdministrationManager.GetSettingValue("ActiveDirectory", "ActiveDirectorySearchTimeoutSeconds", "5")
        Dim seconds = 5
        If Integer.TryParse(configuredSeconds, seconds) AndAlso seconds > 0 Then
            Return seconds
        End If
        Return 5
    End Function

    Private Shared Function EscapeLdapFilterValue(value As String) As String
        ' The backslash is replaced first so the backslashes added by the later replacements are
        ' not escaped again. "a*(b" becomes "a\2a\28b".
        Return (If(value, String.Empty)).Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(vbNullChar, "\00")
    End Function

    Private Shared Function UsernamesMatch(leftUsername As String, rightUsername As String) As Boolean
        ' Both sides are trimmed and lower-cased, and the comparisons below also ignore case.
        Dim first = NormalizeUsername(leftUsername)
        Dim second = NormalizeUsername(rightUsername)

        ' A blank value on either side never matches, even when both sides are blank.
        If String.IsNullOrWhiteSpace(first) OrElse String.IsNullOrWhiteSpace(second) Then
            Return False
        End If

        If String.Equals(first, second, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        ' When the full texts differ, only the bare account names are compared: the text after the
        ' last backslash, then the text before the first "@".
        Dim firstPart = first.Split("\"c).LastOrDefault()
        Dim secondPart = second.Split("\"c).LastOrDefault()
        If firstPart Is Nothing Then
            firstPart = first
        End If
        If secondPart Is Nothing Then
            secondPart = second
        End If
        firstPart = firstPart.Split("@"c).FirstOrDefault()
        secondPart = secondPart.Split("@"c).FirstOrDefault()

        Return Not String.IsNullOrWhiteSpace(firstPart) AndAlso String.Equals(firstPart, secondPart, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function NormalizeUsername(value As String) As String
        Return (If(value, String.Empty)).Trim().ToLowerInvariant()
    End Function

    ' ─── Directory source + universal search ────────────────────────────────────────────────────────────────

    ''' <summary>
    ''' Returns the configured user directory source: "ActiveDirectory" or "LocalMachine".
    ''' </summary>
    Public Shared Function GetUserDirectorySource() As String
        Dim configured = AdministrationManager.GetSettingValue("ActiveDirectory", "UserDirectorySource", "LocalMachine")
        ' Any value other than "ActiveDirectory", compared case-insensitively, including blank or
        ' misspelled values, selects "LocalMachine".
        If String.Equals(configured, "ActiveDirectory", StringComparison.OrdinalIgnoreCase) Then
            Return "ActiveDirectory"
        End If
        Return "LocalMachine"
    End Function

    ''' <summary>
    ''' Searches the configured user directory (Active Directory or Local Machine) based on the
    ''' global UserDirectorySource setting and returns results as ADUserResult objects.
    ''' </summary>
    Public Shared Function SearchDirectoryUsers(searchTerm As String, Optional maxResults As Integer = 50) As List(Of ADUserResult)
        If String.Equals(GetUserDirectorySource(), "ActiveDirectory", StringComparison.OrdinalIgnoreCase) Then
            Return SearchActiveDirectoryUsers(searchTerm, maxResults)
        End If
        Return SearchLocalMachineUsers(searchTerm, maxResults)
    End Function

    ''' <summary>
    ''' Resolves a Windows/UPN-style username against the configured directory source.
    ''' </summary>
    Public Shared Function FindDirectoryUser(username As String) As ADUserResult
        ' Blank input returns Nothing without running a search.
        If String.IsNullOrWhiteSpace(username) Then
            Return Nothing
        End If

        Dim normalized = username.Trim()
        Dim samPart = normalized.Split("\"c).LastOrDefault()
        If String.IsNullOrWhiteSpace(samPart) Then
            samPart = normalized
        End If
        samPart = samPart.Split("@"c).FirstOrDefault()

        ' The search may return partial matches, so results are filtered again with UsernamesMatch
        ' against the full input, and the first match wins. In Active Directory mode a one-letter
        ' name finds nothing, because that search needs at least two characters.
        Return SearchDirectoryUsers(samPart, 100).FirstOrDefault(Function(user) user IsNot Nothing AndAlso UsernamesMatch(user.Username, normalized))
    End Function

    ''' <summary>
    ''' Searches local machine users via AccountManagement (no AD required).
    ''' Returns a list of ADUserResult for display purposes.
    ''' Pass searchTerm = "" to return all (up to maxResults) local machine users.
    ''' </summary>
    Public Shared Function SearchLocalMachineUsers(searchTerm As String, Optional maxResults As Integer = 50) As List(Of ADUserResult)
        Dim results As New List(Of ADUserResult)()
        Dim term = If(searchTerm, String.Empty).Trim()
        ' Clamps the limit to the range 1 to 200. A maxResults of 0 gives 1, and 500 gives 200.
        Dim cap = Math.Max(1, Math.Min(maxResults, 200))

        Try
            ' The context, query user, searcher and result set are each disposed when their Using
            ' block ends, innermost first.
            Using principalContext As New System.DirectoryServices.AccountManagement.PrincipalContext(
                    System.DirectoryServices.AccountManagement.ContextType.Machine)
                Using userPrincipal As New System.DirectoryServices.AccountManagement.UserPrincipal(principalContext)
                    ' An empty UserPrincipal used as the query matches every local user, so the
                    ' term filter below runs in memory.
                    Using searcher As New System.DirectoryServices.AccountManagement.PrincipalSearcher(userPrincipal)
                        Using searchResult = searcher.FindAll()
                            For Each principal As System.DirectoryServices.AccountManagement.UserPrincipal In searchResult.OfType(Of System.DirectoryServices.AccountManagement.UserPrincipal)()
                                ' Entries without a SAM account name are skipped. In the next
                                ' check, an Enabled value of Nothing counts as enabled, and only
                                ' an explicit False is skipped.
                                If principal Is Nothing OrElse String.IsNullOrWhiteSpace(principal.SamAccountName) Then
                                    Continue For
                                End If
                                ' Skip disabled accounts
                                If principal.Enabled IsNot Nothing AndAlso Not principal.Enabled.Value Then
                                    Continue For
                                End If
                                ' The fallback display name is also used for the term filter and
                                ' the final sort.
                                Dim displayName = If(String.IsNullOrWhiteSpace(principal.DisplayName), principal.SamAccountName, principal.DisplayName)
                                ' Simple term filter
                                If term.Length > 0 AndAlso
                                    principal.SamAccountName.IndexOf(term, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                                    displayName.IndexOf(term, StringComparison.OrdinalIgnoreCase) < 0 Then
                                    Continue For
                                End If
                                results.Add(New ADUserResult() With {
                                    .Username = System.Environment.MachineName & "\" & principal.SamAccountName,
                                    .SamAccountName = principal.SamAccountName,
                                    .DisplayName = displayName,
                                    .Email = If(principal.EmailAddress, String.Empty),
                                    .UserPrincipalName = If(principal.UserPrincipalName, String.Empty),
                                    .Source = "LocalMachine"
                                })
                                ' The cap counts entries in enumeration order. The sort at the end
                                ' orders only those first matches; it does not give an
                                ' alphabetical top set.
                                If results.Count >= cap Then
                                    Exit For
                                End If
                            Next
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' On failure, whatever was collected before the exception is still sorted and
            ' returned.
            Logger.Log.Warn("EmailResolver.SearchLocalMachineUsers: search failed - " & ex.Message)
        End Try

        Return results.OrderBy(Function(u) u.DisplayName, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Searches AD users matching searchTerm against sAMAccountName, displayName, and
    ''' userPrincipalName. Returns at most maxResults entries.
    ''' Attribute names are read from settings.
    ''' </summary>
    Public Shared Function SearchActiveDirectoryUsers(searchTerm As String, Optional maxResults As Integer = 50) As List(Of ADUserResult)
        Dim results As New List(Of ADUserResult)()

        ' A term with fewer than two non-blank characters, such as "j", returns an empty list
        ' without contacting the directory.
        If String.IsNullOrWhiteSpace(searchTerm) OrElse searchTerm.Trim().Length < 2 Then
            Return results
        End If

        Try
            Dim adLdapPath = AdministrationManager.GetSettingValue("ActiveDirectory", "ActiveDirectoryLdapPath", "")
            Dim displayNameAttr = AdministrationManager.GetSettingValue("ActiveDirectory", "ActiveDirectoryDisplayNameAttribute", "displayName")
            Dim mailAttr = AdministrationManager.GetSettingValue("ActiveDirectory", "ActiveDirectoryMailAttribute", "mail")
            Dim usernameAttr = AdministrationManager.GetSettingValue("ActiveDirectory", "ActiveDirectoryUsernameAttribute", "msDS-PrincipalName")

            ' Blank attribute settings fall back to the defaults, so every name passed to
            ' PropertiesToLoad and GetAdStringProp is non-blank.
            If String.IsNullOrWhiteSpace(displayNameAttr) Then displayNameAttr = "displayName"
            If String.IsNullOrWhiteSpace(mailAttr) Then mailAttr = "mail"
            If String.IsNullOrWhiteSpace(usernameAttr) Then usernameAttr = "msDS-PrincipalName"

            Dim searchRootPath = adLdapPath

            If String.IsNullOrWhiteSpace(searchRootPath) Then
                Using rootDse As New System.DirectoryServices.DirectoryEntry("LDAP://RootDSE")
                    Dim dnValue = (If(rootDse.Properties("defaultNamingContext").Value, String.Empty)).ToString()
                    If String.IsNullOrWhiteSpace(dnValue) Then
                        Logger.Log.Warn("EmailResolver.SearchActiveDirectoryUsers: RootDSE has no default naming context")
                        ' Returning inside the Using block still disposes the RootDSE entry.
                        Return results
                    End If
                    searchRootPath = "LDAP://" & dnValue
                End Using
            End If

            Dim adSearchTimeoutSeconds = GetActiveDirectorySearchTimeoutSeconds()

            Using searchRoot As New System.DirectoryServices.DirectoryEntry(searchRootPath)
                Using searcher As New System.DirectoryServices.DirectorySearcher(searchRoot)
                    ' Page size is clamped to the range 1 to 200, while the loop below stops at
                    ' the unclamped maxResults.
                    searcher.PageSize = Math.Max(1, Math.Min(maxResults, 200))
                    searcher.ClientTimeout = TimeSpan.FromSeconds(adSearchTimeoutSeconds)
                    searcher.ServerTimeLimit = TimeSpan.FromSeconds(adSearchTimeoutSeconds)

                    ' Distinct adds a name only once when a configured attribute repeats another,
                    ' for example a username attribute set to "sAMAccountName".
                    For Each attr In {"sAMAccountName", displayNameAttr, mailAttr, "userPrincipalName", usernameAttr}.Distinct(StringComparer.OrdinalIgnoreCase)
                        searcher.PropertiesToLoad.Add(attr)
                    Next

                    ' The term is escaped before wildcards are added, so a typed "*" is matched
                    ' literally. For "jo", the filter tests sAMAccountName=jo*, displayName=*jo*
                    ' and userPrincipalName=jo*.
                    Dim escapedTerm = EscapeLdapFilterValue(searchTerm.Trim())
                    searcher.Filter = "(&(objectCategory=person)(objectClass=user)(!(userAccountControl:1.2.840.113556.1.4.803:=2))(|(sAMAccountName=" & escapedTerm & "*)(displayName=*" & escapedTerm & "*)(userPrincipalName=" & escapedTerm & "*)))"

                    Using searchResults = searcher.FindAll()
                        For Each res As System.DirectoryServices.SearchResult In searchResults
                            Dim props = res.Properties
                            Dim sam = GetAdStringProp(props, "sAMAccountName")
                            ' Entries with no sAMAccountName are skipped, because that value is
                            ' the fallback for both Username and DisplayName.
                            If String.IsNullOrWhiteSpace(sam) Then Continue For

                            Dim displayName = GetAdStringProp(props, displayNameAttr)
                            Dim email = GetAdStringProp(props, mailAttr)
                            Dim upn = GetAdStringProp(props, "userPrincipalName")
                            Dim connectionUsername = GetAdStringProp(props, usernameAttr)
                            ' When the configured username attribute is empty for an entry, the
                            ' bare SAM name becomes its Username.
                            If String.IsNullOrWhiteSpace(connectionUsername) Then
                                connectionUsername = sam
                            End If

                            results.Add(New ADUserResult() With {
                                .Username = connectionUsername,
                                .SamAccountName = sam,
                                .DisplayName = If(String.IsNullOrWhiteSpace(displayName), sam, displayName),
                                .Email = email,
                                .UserPrincipalName = upn,
                                .Source = "ActiveDirectory"
                            })
                            ' Stops reading results once maxResults entries have been collected.
                            If results.Count >= maxResults Then Exit For
                        Next
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' The failure is logged, and any entries collected before it are still returned.
            Logger.Log.Warn("EmailResolver.SearchActiveDirectoryUsers: search failed", ex)
        End Try

        Return results
    End Function

    Private Shared Function GetAdStringProp(props As System.DirectoryServices.ResultPropertyCollection, attrName As String) As String
        ' Only the first value is read, trimmed. An absent or empty value collection gives empty
        ' text.
        Dim vals = props(attrName)
        If vals Is Nothing OrElse vals.Count = 0 Then Return String.Empty
        Return (If(vals(0), String.Empty)).ToString().Trim()
    End Function

End Class
