Namespace garmeLin
Partial Public Class License
    Implements ILicense, IDisposable

    ''' <summary>
    ''' Checks the stored company name, licence key and edition name against the built-in hash
    ''' lists. It returns the resulting _gateway.FullMode, and shows, refreshes or removes the tray
    ''' notice. NoInlining keeps this method as its own frame, so the JIT never merges it into a
    ''' caller. CheckType False skips all tray handling; only the gateway state is worked out.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> Friend Function ValidateLicense(Optional ByVal CheckType As Boolean = True) As Boolean
        ' ActiveKey selects the edition, ActiveKeyPart1 the company group inside it, and
        ' ActiveKeyPart2 the key that group accepts. AssemblyKey is tested only against the exempt
        ' and accepted assembly entries. Each is compared as a whole string to a table entry,
        ' never in part.
        Dim AssemblyKey, ActiveKeyPart1, ActiveKey, ActiveKeyPart2 As String
        ' KeySalt2 is declared first but appended second: ActiveKey and AssemblyKey are both built
        ' as value, then KeySalt1, then KeySalt2. Swapping the two in either expression would
        ' change those hashes, and no stored edition or assembly entry would match.
        Dim KeySalt2 As String = _gateway.XorWithRandomKey(Resources2.StringTable.GetString(54856))
        ' Both salts are decoded with XorWithRandomKey from table strings on every call; nothing
        ' caches them between calls. The company and key hashes below use no salt, only the double
        ' MD5.
        Dim KeySalt1 As String = _gateway.XorWithRandomKey(Resources2.StringTable.GetString(54912))
        ' This runs outside any Try, so _licenseTypeName must not be Nothing here or the exception
        ' escapes to the caller. ToUpper makes the edition name match regardless of the case it
        ' was entered in.
        ActiveKey = ComputeMd5Hash(_licenseTypeName.ToUpper() & KeySalt1 & KeySalt2)
        ' The part hashes start empty and are filled only on the full check. The early full-mode
        ' return never reads them, so their values play no part on that path.
        ActiveKeyPart1 = ""
        ActiveKeyPart2 = ""
        AssemblyKey = ""
        ' This inner Try wraps only the assembly hash. A failure there neither stops validation
        ' nor reaches the outer Catch and its log line.
        Try
            ' GetEntryAssembly returns Nothing when the process was not started from a managed
            ' executable. The exception is swallowed, so AssemblyKey stays "" and simply matches
            ' none of the stored entries.
            AssemblyKey = ComputeMd5Hash(System.Reflection.Assembly.GetEntryAssembly().GetName().Name.Trim().ToUpper() & KeySalt1 & KeySalt2)
        Catch ex As Exception
        End Try

        ' Assigning the function name sets the default result before any test, so a path that
        ' leaves without a later assignment returns False.
        ValidateLicense = False
        ' The outer Try covers everything from the full-mode test to the final result. An
        ' exception from a length check, a table lookup, the log write or ReportError therefore
        ' ends in the Catch at the bottom with a False result.
        Try
            ' Once full mode is set, later calls return True straight away without re-hashing the
            ' company or key. The log write and the LicenseChecked flag below are also skipped on
            ' this path.
            If _gateway.FullMode Then
                ' On the early return the notice is created only when CheckType is True, the
                ' gateway is not registered, no notice exists yet and the entry assembly hash is
                ' not the exempt one.
                If CheckType = True AndAlso Not _gateway.RegistrationState = _gateway.RegisteredState AndAlso Not SerialDevice.SerialModem._initialized AndAlso Not AssemblyKey = Resources2.StringTable.GetString(54958) Then
                    Try
                        ' The notice is built from nine values, FullMode first, which is True on
                        ' this path. BaseTag is passed as it stands, because the reset of BaseTag
                        ' to LastTag happens only on the full check further down.
                        SerialDevice.SerialModem.SharedState = New TrayNotifierApp.TrayNotifier(_gateway.FullMode, _companyName, _licenseTypeName, _gateway.Version, _gateway.BaseTag, _gateway.LastTag, _gateway.BlockedAddress, _gateway.DisabledStatus, _gateway.AlternateUssdChannel)
                        ' _initialized holds the CreateTrayIcon result, so a False return lets a
                        ' later call try again. Any exception is swallowed, so a tray failure
                        ' never changes the validation result.
                        SerialDevice.SerialModem._initialized = SerialDevice.SerialModem.SharedState.CreateTrayIcon()
                    Catch ex As Exception
                    End Try
                End If
                ' Returning here also skips the tray block at the end. When full mode is already
                ' on, an existing notice is neither refreshed nor disposed, even if the gateway
                ' has since been registered.
                ValidateLicense = True
                Exit Function
            End If
            ' BaseTag is reset to LastTag before matching. A failed or unmatched check therefore
            ' leaves LastTag in place, and only a successful branch overwrites it.
            _gateway.BaseTag = _gateway.LastTag
            ' The timestamp is written on every full check, and only there, not on the early
            ' return above.
            _gateway.Logger.WriteTimestampedLine(_gateway.XorWithRandomKey(Resources2.StringTable.GetString(55026)), Date.Now)
            ' All three values must be non-empty to attempt a match. If any of them is Nothing,
            ' .Length throws, and the outer Catch returns False.
            If _companyName.Length <> 0 AndAlso _
                            _licenseKey.Length <> 0 AndAlso _
                            _licenseTypeName.Length <> 0 Then
                ' Full mode is cleared before matching, so only a successful comparison below can
                ' set it again.
                _gateway.FullMode = False
                ' The company name is upper-cased, hashed twice and then upper-cased again. Input
                ' case and the letter case of the hex digest therefore both stop mattering. Stored
                ' entries must be in that same double-hashed, upper-case form.
                ActiveKeyPart1 = ComputeMd5Hash(ComputeMd5Hash(_companyName.ToUpper())).ToUpper()
                ' The licence key goes through the same double hash as the company name. The
                ' company hash picks the group, and the key hash must then equal that group's key
                ' entry.
                ActiveKeyPart2 = ComputeMd5Hash(ComputeMd5Hash(_licenseKey.ToUpper())).ToUpper()

                ' The edition hash picks exactly one branch, and Select Case takes the first
                ' matching Case. An edition that matches no Case leaves FullMode False, which
                ' leads to error 9008 below.
                Select Case ActiveKey.ToUpper()
                    ' This edition accepts a single company and key pair. A match marks the
                    ' gateway registered and switches BaseTag to AlternateUssdChannel.
                    Case Resources2.StringTable.GetString(55086)
                        ' AndAlso compares the key hash only after the company hash has matched
                        ' the single accepted entry. Either mismatch leaves FullMode False, which
                        ' ends in error 9008 after the Select.
                        If (ActiveKeyPart1 = Resources2.StringTable.GetString(55154) AndAlso _
                            ActiveKeyPart2 = Resources2.StringTable.GetString(55222)) Then
                            ' This edition sets FullMode, BaseTag and RegistrationState inline,
                            ' because its Case has no shared step after the test like the next
                            ' edition has.
                            _gateway.FullMode = True
                            _gateway.BaseTag = _gateway.AlternateUssdChannel
                            ' The registered state also steers the tray block at the end. With
                            ' CheckType True, an existing notice is disposed rather than
                            ' refreshed, and no new one is created.
                            _gateway.RegistrationState = _gateway.RegisteredState
                        End If

                    ' In this edition, an entry assembly whose hash equals the stored value is
                    ' enough on its own; company and key are not compared.
                    Case Resources2.StringTable.GetString(55290)
                        ' To reach this test, company, key and edition must all be non-empty,
                        ' because the outer If requires all three. That holds even though the
                        ' assembly hash alone decides this result.
                        If AssemblyKey = Resources2.StringTable.GetString(55358) Then
                            ' A match skips the whole company list. The step after End If then
                            ' sets BaseTag and registers the gateway, exactly as a company and key
                            ' match would.
                            _gateway.FullMode = True
                        Else
                            ' Each Case lists company hashes that share one accepted key hash.
                            ' Only the first Case containing ActiveKeyPart1 is ever evaluated. A
                            ' company hash added to two groups would therefore only be checked
                            ' against the earlier group's key.
                            Select Case ActiveKeyPart1
                                ' First of this edition's company groups: 12 company hashes share
                                ' the one key entry tested below. Example: a company whose double
                                ' hash equals the fifth entry passes only if its key hash equals
                                ' that key entry. No other group's key is consulted for it.
                                Case Resources2.StringTable.GetString(55426), Resources2.StringTable.GetString(55494), Resources2.StringTable.GetString(55562), Resources2.StringTable.GetString(55630),
                                     Resources2.StringTable.GetString(55698), Resources2.StringTable.GetString(55766), Resources2.StringTable.GetString(55834), Resources2.StringTable.GetString(55902),
                                     Resources2.StringTable.GetString(55970), Resources2.StringTable.GetString(56038), Resources2.StringTable.GetString(56106), Resources2.StringTable.GetString(56174)
                                    ' This is the only key accepted for the 12 companies above. A
                                    ' key hash that is valid in a later group fails here, because
                                    ' a company that matches this Case never reaches a later one.
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(56242) Then
                                        ' Inside a group only FullMode changes. BaseTag and
                                        ' registration wait for the shared step after End If, so
                                        ' every group ends the same way.
                                        _gateway.FullMode = True
                                    End If
                                ' A group of one: a single company hash paired with its own key
                                ' entry.
                                Case Resources2.StringTable.GetString(56310)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(56378) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 12 company hashes sharing one key entry. On a hit, the
                                ' registration step after End If does the rest.
                                Case Resources2.StringTable.GetString(56446), Resources2.StringTable.GetString(56514), Resources2.StringTable.GetString(56582), Resources2.StringTable.GetString(56650),
                                     Resources2.StringTable.GetString(56718), Resources2.StringTable.GetString(56786), Resources2.StringTable.GetString(56854), Resources2.StringTable.GetString(56922),
                                     Resources2.StringTable.GetString(56990), Resources2.StringTable.GetString(57058), Resources2.StringTable.GetString(57126), Resources2.StringTable.GetString(57194)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(57262) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 11 company hashes sharing one key entry.
                                Case Resources2.StringTable.GetString(57330), Resources2.StringTable.GetString(57398), Resources2.StringTable.GetString(57466), Resources2.StringTable.GetString(57534),
                                     Resources2.StringTable.GetString(57602), Resources2.StringTable.GetString(57670), Resources2.StringTable.GetString(57738), Resources2.StringTable.GetString(57806),
                                     Resources2.StringTable.GetString(57874), Resources2.StringTable.GetString(57942), Resources2.StringTable.GetString(58010)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(58078) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 12 company hashes sharing one key entry.
                                Case Resources2.StringTable.GetString(58146), Resources2.StringTable.GetString(58214), Resources2.StringTable.GetString(58282), Resources2.StringTable.GetString(58350),
                                     Resources2.StringTable.GetString(58418), Resources2.StringTable.GetString(58486), Resources2.StringTable.GetString(58554), Resources2.StringTable.GetString(58622),
                                     Resources2.StringTable.GetString(58690), Resources2.StringTable.GetString(58758), Resources2.StringTable.GetString(58826), Resources2.StringTable.GetString(58894)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(58962) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 12 company hashes sharing one key entry.
                                Case Resources2.StringTable.GetString(59030), Resources2.StringTable.GetString(59098), Resources2.StringTable.GetString(59166), Resources2.StringTable.GetString(59234),
                                     Resources2.StringTable.GetString(59302), Resources2.StringTable.GetString(59370), Resources2.StringTable.GetString(59438), Resources2.StringTable.GetString(59506),
                                     Resources2.StringTable.GetString(59574), Resources2.StringTable.GetString(59642), Resources2.StringTable.GetString(59710), Resources2.StringTable.GetString(59778)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(59846) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 14 company hashes share the one key tested below. Example: any
                                ' of the 14 with that key sets FullMode, and then BaseTag and
                                ' RegistrationState are written after End If.
                                Case Resources2.StringTable.GetString(59914), Resources2.StringTable.GetString(59982), Resources2.StringTable.GetString(60050), Resources2.StringTable.GetString(60118),
                                     Resources2.StringTable.GetString(60186), Resources2.StringTable.GetString(60254), Resources2.StringTable.GetString(60322), Resources2.StringTable.GetString(60390),
                                     Resources2.StringTable.GetString(60458), Resources2.StringTable.GetString(60526), Resources2.StringTable.GetString(60594), Resources2.StringTable.GetString(60662),
                                     Resources2.StringTable.GetString(60730), Resources2.StringTable.GetString(60798)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(60866) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 10 company hashes with one shared key.
                                Case Resources2.StringTable.GetString(60934), Resources2.StringTable.GetString(61002), Resources2.StringTable.GetString(61070), Resources2.StringTable.GetString(61138),
                                     Resources2.StringTable.GetString(61206), Resources2.StringTable.GetString(61274), Resources2.StringTable.GetString(61342), Resources2.StringTable.GetString(61410),
                                     Resources2.StringTable.GetString(61478), Resources2.StringTable.GetString(61546)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(61614) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 10 company hashes with one shared key.
                                Case Resources2.StringTable.GetString(61682), Resources2.StringTable.GetString(61750), Resources2.StringTable.GetString(61818), Resources2.StringTable.GetString(61886),
                                     Resources2.StringTable.GetString(61954), Resources2.StringTable.GetString(62022), Resources2.StringTable.GetString(62090), Resources2.StringTable.GetString(62158),
                                     Resources2.StringTable.GetString(62226), Resources2.StringTable.GetString(62294)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(62362) Then
                                        _gateway.FullMode = True
                                    End If
                                ' A single company with a single key.
                                Case Resources2.StringTable.GetString(62430)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(62498) Then
                                        _gateway.FullMode = True
                                    End If
                                ' Another single company and key, each with its own pair of
                                ' entries.
                                Case Resources2.StringTable.GetString(62566)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(62634) Then
                                        _gateway.FullMode = True
                                    End If
                                ' First of five consecutive groups of 10 company hashes, each
                                ' group with its own key entry. Example: a company listed here
                                ' whose key hash equals the next group's key fails, because only
                                ' this group's key is compared.
                                Case Resources2.StringTable.GetString(62702), Resources2.StringTable.GetString(62770), Resources2.StringTable.GetString(62838), Resources2.StringTable.GetString(62906),
                                     Resources2.StringTable.GetString(62974), Resources2.StringTable.GetString(63042), Resources2.StringTable.GetString(63110), Resources2.StringTable.GetString(63178),
                                     Resources2.StringTable.GetString(63246), Resources2.StringTable.GetString(63314)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(63382) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 10 company hashes, one key.
                                Case Resources2.StringTable.GetString(63450), Resources2.StringTable.GetString(63518), Resources2.StringTable.GetString(63586), Resources2.StringTable.GetString(63654),
                                     Resources2.StringTable.GetString(63722), Resources2.StringTable.GetString(63790), Resources2.StringTable.GetString(63858), Resources2.StringTable.GetString(63926),
                                     Resources2.StringTable.GetString(63994), Resources2.StringTable.GetString(64062)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(64130) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 10 company hashes, one key.
                                Case Resources2.StringTable.GetString(64198), Resources2.StringTable.GetString(64266), Resources2.StringTable.GetString(64334), Resources2.StringTable.GetString(64402),
                                     Resources2.StringTable.GetString(64470), Resources2.StringTable.GetString(64538), Resources2.StringTable.GetString(64606), Resources2.StringTable.GetString(64674),
                                     Resources2.StringTable.GetString(64742), Resources2.StringTable.GetString(64810)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(64878) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 10 company hashes, one key.
                                Case Resources2.StringTable.GetString(64946), Resources2.StringTable.GetString(65014), Resources2.StringTable.GetString(65082), Resources2.StringTable.GetString(65150),
                                     Resources2.StringTable.GetString(65218), Resources2.StringTable.GetString(65286), Resources2.StringTable.GetString(65354), Resources2.StringTable.GetString(65422),
                                     Resources2.StringTable.GetString(65490), Resources2.StringTable.GetString(65558)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(65626) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 10 company hashes, one key; the last of the five groups of ten.
                                Case Resources2.StringTable.GetString(65694), Resources2.StringTable.GetString(65762), Resources2.StringTable.GetString(65830), Resources2.StringTable.GetString(65898),
                                     Resources2.StringTable.GetString(65966), Resources2.StringTable.GetString(66034), Resources2.StringTable.GetString(66102), Resources2.StringTable.GetString(66170),
                                     Resources2.StringTable.GetString(66238), Resources2.StringTable.GetString(66306)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(66374) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 12 company hashes, one key.
                                Case Resources2.StringTable.GetString(66442), Resources2.StringTable.GetString(66510), Resources2.StringTable.GetString(66578), Resources2.StringTable.GetString(66646),
                                     Resources2.StringTable.GetString(66714), Resources2.StringTable.GetString(66782), Resources2.StringTable.GetString(66850), Resources2.StringTable.GetString(66918),
                                     Resources2.StringTable.GetString(66986), Resources2.StringTable.GetString(67054), Resources2.StringTable.GetString(67122), Resources2.StringTable.GetString(67190)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(67258) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 12 company hashes, one key.
                                Case Resources2.StringTable.GetString(67326), Resources2.StringTable.GetString(67394), Resources2.StringTable.GetString(67462), Resources2.StringTable.GetString(67530),
                                     Resources2.StringTable.GetString(67598), Resources2.StringTable.GetString(67666), Resources2.StringTable.GetString(67734), Resources2.StringTable.GetString(67802),
                                     Resources2.StringTable.GetString(67870), Resources2.StringTable.GetString(67938), Resources2.StringTable.GetString(68006), Resources2.StringTable.GetString(68074)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(68142) Then
                                        _gateway.FullMode = True
                                    End If
                                ' A single company and key.
                                Case Resources2.StringTable.GetString(68210)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(68278) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 14 company hashes, one key.
                                Case Resources2.StringTable.GetString(68346), Resources2.StringTable.GetString(68414), Resources2.StringTable.GetString(68482), Resources2.StringTable.GetString(68550),
                                     Resources2.StringTable.GetString(68618), Resources2.StringTable.GetString(68686), Resources2.StringTable.GetString(68754), Resources2.StringTable.GetString(68822),
                                     Resources2.StringTable.GetString(68890), Resources2.StringTable.GetString(68958), Resources2.StringTable.GetString(69026), Resources2.StringTable.GetString(69094),
                                     Resources2.StringTable.GetString(69162), Resources2.StringTable.GetString(69230)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(69298) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 12 company hashes, one key.
                                Case Resources2.StringTable.GetString(69366), Resources2.StringTable.GetString(69434), Resources2.StringTable.GetString(69502), Resources2.StringTable.GetString(69570),
                                     Resources2.StringTable.GetString(69638), Resources2.StringTable.GetString(69706), Resources2.StringTable.GetString(69774), Resources2.StringTable.GetString(69842),
                                     Resources2.StringTable.GetString(69910), Resources2.StringTable.GetString(69978), Resources2.StringTable.GetString(70046), Resources2.StringTable.GetString(70114)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(70182) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 11 company hashes, one key.
                                Case Resources2.StringTable.GetString(70250), Resources2.StringTable.GetString(70318), Resources2.StringTable.GetString(70386), Resources2.StringTable.GetString(70454),
                                     Resources2.StringTable.GetString(70522), Resources2.StringTable.GetString(70590), Resources2.StringTable.GetString(70658), Resources2.StringTable.GetString(70726),
                                     Resources2.StringTable.GetString(70794), Resources2.StringTable.GetString(70862), Resources2.StringTable.GetString(70930)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(70998) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 12 company hashes, one key.
                                Case Resources2.StringTable.GetString(71066), Resources2.StringTable.GetString(71134), Resources2.StringTable.GetString(71202), Resources2.StringTable.GetString(71270),
                                     Resources2.StringTable.GetString(71338), Resources2.StringTable.GetString(71406), Resources2.StringTable.GetString(71474), Resources2.StringTable.GetString(71542),
                                     Resources2.StringTable.GetString(71610), Resources2.StringTable.GetString(71678), Resources2.StringTable.GetString(71746), Resources2.StringTable.GetString(71814)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(71882) Then
                                        _gateway.FullMode = True
                                    End If
                                ' 8 company hashes, one key.
                                Case Resources2.StringTable.GetString(71950), Resources2.StringTable.GetString(72018), Resources2.StringTable.GetString(72086), Resources2.StringTable.GetString(72154),
                                     Resources2.StringTable.GetString(72222), Resources2.StringTable.GetString(72290), Resources2.StringTable.GetString(72358), Resources2.StringTable.GetString(72426)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(72494) Then
                                        _gateway.FullMode = True
                                    End If
                                ' A single company and key.
                                Case Resources2.StringTable.GetString(72562)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(72630) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(72698), Resources2.StringTable.GetString(72766)
                                    ' Companies in this group are accepted with either of two key
                                    ' hashes.
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(72834) OrElse ActiveKeyPart2 = Resources2.StringTable.GetString(72902) Then
                                        ' Example: each of the two companies passes with either
                                        ' key, so four company and key combinations set FullMode
                                        ' here.
                                        _gateway.FullMode = True
                                    End If
                                ' 16 company hashes with one key entry. This group and the next
                                ' are the longest lists in this edition.
                                Case Resources2.StringTable.GetString(72970), Resources2.StringTable.GetString(73038), Resources2.StringTable.GetString(73106), Resources2.StringTable.GetString(73174),
                                     Resources2.StringTable.GetString(73242), Resources2.StringTable.GetString(73310), Resources2.StringTable.GetString(73378), Resources2.StringTable.GetString(73446),
                                     Resources2.StringTable.GetString(73514), Resources2.StringTable.GetString(73582), Resources2.StringTable.GetString(73650), Resources2.StringTable.GetString(73718),
                                     Resources2.StringTable.GetString(73786), Resources2.StringTable.GetString(73854), Resources2.StringTable.GetString(73922), Resources2.StringTable.GetString(73990)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(74058) Then
                                        _gateway.FullMode = True
                                    End If
                                ' Another 16 company hashes with a key entry of their own.
                                Case Resources2.StringTable.GetString(74126), Resources2.StringTable.GetString(74194), Resources2.StringTable.GetString(74262), Resources2.StringTable.GetString(74330),
                                     Resources2.StringTable.GetString(74398), Resources2.StringTable.GetString(74466), Resources2.StringTable.GetString(74534), Resources2.StringTable.GetString(74602),
                                     Resources2.StringTable.GetString(74670), Resources2.StringTable.GetString(74738), Resources2.StringTable.GetString(74806), Resources2.StringTable.GetString(74874),
                                     Resources2.StringTable.GetString(74942), Resources2.StringTable.GetString(75010), Resources2.StringTable.GetString(75078), Resources2.StringTable.GetString(75146)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(75214) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(75282)
                                    ' Or evaluates both comparisons, unlike OrElse. With plain
                                    ' string comparisons the result is the same.
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(75350) Or ActiveKeyPart2 = Resources2.StringTable.GetString(75418) Then
                                        _gateway.FullMode = True
                                    End If
                                ' Three company hashes, one key.
                                Case Resources2.StringTable.GetString(75486), Resources2.StringTable.GetString(75554), Resources2.StringTable.GetString(75622)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(75690) Then
                                        _gateway.FullMode = True
                                    End If
                                ' From here on, the groups in this edition are small: mostly two
                                ' company hashes sharing one key, with a few single or three-entry
                                ' groups.
                                Case Resources2.StringTable.GetString(75758), Resources2.StringTable.GetString(75826)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(75894) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(75962), Resources2.StringTable.GetString(76030)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(76098) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(76166), Resources2.StringTable.GetString(76234)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(76302) Then
                                        _gateway.FullMode = True
                                    End If
                                ' A single company and key.
                                Case Resources2.StringTable.GetString(76370)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(76438) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(76506), Resources2.StringTable.GetString(76574)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(76642) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(76710), Resources2.StringTable.GetString(76778)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(76846) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(76914), Resources2.StringTable.GetString(76982)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(77050) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(77118)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(77186) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(77254), Resources2.StringTable.GetString(77322)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(77390) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(77458), Resources2.StringTable.GetString(77526)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(77594) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(77662), Resources2.StringTable.GetString(77730)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(77798) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(77866), Resources2.StringTable.GetString(77934)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(78002) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(78070), Resources2.StringTable.GetString(78138)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(78206) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(78274), Resources2.StringTable.GetString(78342)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(78410) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(78478), Resources2.StringTable.GetString(78546)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(78614) Then
                                        _gateway.FullMode = True
                                    End If
                                ' Three company hashes, one key.
                                Case Resources2.StringTable.GetString(78682), Resources2.StringTable.GetString(78750), Resources2.StringTable.GetString(78818)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(78886) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(78954), Resources2.StringTable.GetString(79022)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(79090) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(79158), Resources2.StringTable.GetString(79226)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(79294) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(79362), Resources2.StringTable.GetString(79430)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(79498) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(79566), Resources2.StringTable.GetString(79634)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(79702) Then
                                        _gateway.FullMode = True
                                    End If
                                ' First of three consecutive three-company groups, each with its
                                ' own key.
                                Case Resources2.StringTable.GetString(79770), Resources2.StringTable.GetString(79838), Resources2.StringTable.GetString(79906)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(79974) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(80042), Resources2.StringTable.GetString(80110), Resources2.StringTable.GetString(80178)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(80246) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(80314), Resources2.StringTable.GetString(80382), Resources2.StringTable.GetString(80450)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(80518) Then
                                        _gateway.FullMode = True
                                    End If
                                ' A single company and key.
                                Case Resources2.StringTable.GetString(80586)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(80654) Then
                                        _gateway.FullMode = True
                                    End If
                                Case Resources2.StringTable.GetString(80722)
                                    ' Companies in this group are accepted with any of three key
                                    ' hashes. A key outside the list leaves FullMode False without
                                    ' an error inside this Select.
                                    Select Case ActiveKeyPart2
                                        ' Three key entries share one Case, so any of them sets
                                        ' FullMode. With no Case Else, any other key hash leaves
                                        ' FullMode False.
                                        Case Resources2.StringTable.GetString(80790), Resources2.StringTable.GetString(80858), Resources2.StringTable.GetString(80926)
                                            _gateway.FullMode = True
                                    End Select
                                ' Last group of this edition. A company hash found in no group
                                ' reaches End Select with FullMode still False, so the shared step
                                ' below is skipped and error 9008 follows.
                                Case Resources2.StringTable.GetString(80994), Resources2.StringTable.GetString(81062)
                                    If ActiveKeyPart2 = Resources2.StringTable.GetString(81130) Then
                                        _gateway.FullMode = True
                                    End If
                            End Select
                        End If
                        ' This step applies whether the match came from the assembly hash or from
                        ' a company and key pair.
                        If _gateway.FullMode Then
                            ' BaseTag is overwritten only after a match. Without one, it keeps the
                            ' LastTag value copied in before the Select.
                            _gateway.BaseTag = _gateway.AlternateUssdChannel
                            ' Registering here means the tray block at the end disposes any
                            ' existing notice and creates none, so no notice receives the BaseTag
                            ' above on this call.
                            _gateway.RegistrationState = _gateway.RegisteredState
                        End If

                    ' This edition has no assembly exemption. The company and key hashes alone
                    ' decide, and a match leads to DisabledStatus instead of AlternateUssdChannel.
                    Case Resources2.StringTable.GetString(81198)
                        ' As before, the first Case that contains the company hash is the only one
                        ' tested. A listed company with the wrong key ends with FullMode False.
                        Select Case ActiveKeyPart1
                            ' First of three single-company groups in a row, each with its own key
                            ' entry.
                            Case Resources2.StringTable.GetString(81266)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(81334) Then
                                    ' In this edition too, a hit changes only FullMode here; the
                                    ' BaseTag and registration writes follow End Select.
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(81402)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(81470) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(81538)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(81606) Then
                                    _gateway.FullMode = True
                                End If
                            ' 8 company hashes sharing one key.
                            Case Resources2.StringTable.GetString(81674), Resources2.StringTable.GetString(81742), Resources2.StringTable.GetString(81810), Resources2.StringTable.GetString(81878),
                                 Resources2.StringTable.GetString(81946), Resources2.StringTable.GetString(82014), Resources2.StringTable.GetString(82082), Resources2.StringTable.GetString(82150)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(82218) Then
                                    _gateway.FullMode = True
                                End If
                            ' A single company and key.
                            Case Resources2.StringTable.GetString(82286)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(82354) Then
                                    _gateway.FullMode = True
                                End If
                            ' 11 company hashes, one key.
                            Case Resources2.StringTable.GetString(82422), Resources2.StringTable.GetString(82490), Resources2.StringTable.GetString(82558), Resources2.StringTable.GetString(82626),
                                 Resources2.StringTable.GetString(82694), Resources2.StringTable.GetString(82762), Resources2.StringTable.GetString(82830), Resources2.StringTable.GetString(82898),
                                 Resources2.StringTable.GetString(82966), Resources2.StringTable.GetString(83034), Resources2.StringTable.GetString(83102)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(83170) Then
                                    _gateway.FullMode = True
                                End If
                            ' 12 company hashes, one key.
                            Case Resources2.StringTable.GetString(83238), Resources2.StringTable.GetString(83306), Resources2.StringTable.GetString(83374), Resources2.StringTable.GetString(83442),
                                 Resources2.StringTable.GetString(83510), Resources2.StringTable.GetString(83578), Resources2.StringTable.GetString(83646), Resources2.StringTable.GetString(83714),
                                 Resources2.StringTable.GetString(83782), Resources2.StringTable.GetString(83850), Resources2.StringTable.GetString(83918), Resources2.StringTable.GetString(83986)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(84054) Then
                                    _gateway.FullMode = True
                                End If
                            ' 9 company hashes, one key.
                            Case Resources2.StringTable.GetString(84122), Resources2.StringTable.GetString(84190), Resources2.StringTable.GetString(84258), Resources2.StringTable.GetString(84326),
                                 Resources2.StringTable.GetString(84394), Resources2.StringTable.GetString(84462), Resources2.StringTable.GetString(84530), Resources2.StringTable.GetString(84598),
                                 Resources2.StringTable.GetString(84666)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(84734) Then
                                    _gateway.FullMode = True
                                End If
                            ' 10 company hashes, one key.
                            Case Resources2.StringTable.GetString(84802), Resources2.StringTable.GetString(84870), Resources2.StringTable.GetString(84938), Resources2.StringTable.GetString(85006),
                                 Resources2.StringTable.GetString(85074), Resources2.StringTable.GetString(85142), Resources2.StringTable.GetString(85210), Resources2.StringTable.GetString(85278),
                                 Resources2.StringTable.GetString(85346), Resources2.StringTable.GetString(85414)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(85482) Then
                                    _gateway.FullMode = True
                                End If
                            ' 11 company hashes, one key.
                            Case Resources2.StringTable.GetString(85550), Resources2.StringTable.GetString(85618), Resources2.StringTable.GetString(85686), Resources2.StringTable.GetString(85754),
                                 Resources2.StringTable.GetString(85822), Resources2.StringTable.GetString(85890), Resources2.StringTable.GetString(85958), Resources2.StringTable.GetString(86026),
                                 Resources2.StringTable.GetString(86094), Resources2.StringTable.GetString(86162), Resources2.StringTable.GetString(86230)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(86298) Then
                                    _gateway.FullMode = True
                                End If
                            ' 11 company hashes, one key.
                            Case Resources2.StringTable.GetString(86366), Resources2.StringTable.GetString(86434), Resources2.StringTable.GetString(86502), Resources2.StringTable.GetString(86570),
                                 Resources2.StringTable.GetString(86638), Resources2.StringTable.GetString(86706), Resources2.StringTable.GetString(86774), Resources2.StringTable.GetString(86842),
                                 Resources2.StringTable.GetString(86910), Resources2.StringTable.GetString(86978), Resources2.StringTable.GetString(87046)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(87114) Then
                                    _gateway.FullMode = True
                                End If
                            ' 14 company hashes, one key.
                            Case Resources2.StringTable.GetString(87182), Resources2.StringTable.GetString(87250), Resources2.StringTable.GetString(87318), Resources2.StringTable.GetString(87386),
                                 Resources2.StringTable.GetString(87454), Resources2.StringTable.GetString(87522), Resources2.StringTable.GetString(87590), Resources2.StringTable.GetString(87658),
                                 Resources2.StringTable.GetString(87726), Resources2.StringTable.GetString(87794), Resources2.StringTable.GetString(87862), Resources2.StringTable.GetString(87930),
                                 Resources2.StringTable.GetString(87998), Resources2.StringTable.GetString(88066)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(88134) Then
                                    _gateway.FullMode = True
                                End If
                            ' 13 company hashes, one key.
                            Case Resources2.StringTable.GetString(88202), Resources2.StringTable.GetString(88270), Resources2.StringTable.GetString(88338), Resources2.StringTable.GetString(88406),
                                 Resources2.StringTable.GetString(88474), Resources2.StringTable.GetString(88542), Resources2.StringTable.GetString(88610), Resources2.StringTable.GetString(88678),
                                 Resources2.StringTable.GetString(88746), Resources2.StringTable.GetString(88814), Resources2.StringTable.GetString(88882), Resources2.StringTable.GetString(88950),
                                 Resources2.StringTable.GetString(89018)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(89086) Then
                                    _gateway.FullMode = True
                                End If
                            ' A single company and key.
                            Case Resources2.StringTable.GetString(89154)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(89222) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(89290), Resources2.StringTable.GetString(89358)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(89426) Then
                                    _gateway.FullMode = True
                                End If
                            ' 12 company hashes, one key.
                            Case Resources2.StringTable.GetString(89494), Resources2.StringTable.GetString(89562), Resources2.StringTable.GetString(89630), Resources2.StringTable.GetString(89698),
                                 Resources2.StringTable.GetString(89766), Resources2.StringTable.GetString(89834), Resources2.StringTable.GetString(89902), Resources2.StringTable.GetString(89970),
                                 Resources2.StringTable.GetString(90038), Resources2.StringTable.GetString(90106), Resources2.StringTable.GetString(90174), Resources2.StringTable.GetString(90242)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(90310) Then
                                    _gateway.FullMode = True
                                End If
                            ' 17 company hashes, the longest list in this method, all checked
                            ' against the single key entry below. Example: any of the 17 with that
                            ' key passes; any of them with another key fails without trying later
                            ' groups.
                            Case Resources2.StringTable.GetString(90378), Resources2.StringTable.GetString(90446), Resources2.StringTable.GetString(90514), Resources2.StringTable.GetString(90582),
                                 Resources2.StringTable.GetString(90650), Resources2.StringTable.GetString(90718), Resources2.StringTable.GetString(90786), Resources2.StringTable.GetString(90854),
                                 Resources2.StringTable.GetString(90922), Resources2.StringTable.GetString(90990), Resources2.StringTable.GetString(91058), Resources2.StringTable.GetString(91126),
                                 Resources2.StringTable.GetString(91194), Resources2.StringTable.GetString(91262), Resources2.StringTable.GetString(91330), Resources2.StringTable.GetString(91398),
                                 Resources2.StringTable.GetString(91466)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(91534) Then
                                    _gateway.FullMode = True
                                End If
                            ' Three company hashes, one key.
                            Case Resources2.StringTable.GetString(91602), Resources2.StringTable.GetString(91670), Resources2.StringTable.GetString(91738)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(91806) Then
                                    _gateway.FullMode = True
                                End If
                            ' From here on, this edition has only two-company groups and single
                            ' pairs.
                            Case Resources2.StringTable.GetString(91874), Resources2.StringTable.GetString(91942)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(92010) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(92078)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(92146) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(92214), Resources2.StringTable.GetString(92282)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(92350) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(92418), Resources2.StringTable.GetString(92486)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(92554) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(92622), Resources2.StringTable.GetString(92690)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(92758) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(92826), Resources2.StringTable.GetString(92894)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(92962) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(93030), Resources2.StringTable.GetString(93098)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(93166) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(93234)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(93302) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(93370), Resources2.StringTable.GetString(93438)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(93506) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(93574), Resources2.StringTable.GetString(93642)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(93710) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(93778), Resources2.StringTable.GetString(93846)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(93914) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(93982), Resources2.StringTable.GetString(94050)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(94118) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(94186)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(94254) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(94322)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(94390) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(94458), Resources2.StringTable.GetString(94526)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(94594) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(94662), Resources2.StringTable.GetString(94730)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(94798) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(94866), Resources2.StringTable.GetString(94934)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(95002) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(95070), Resources2.StringTable.GetString(95138)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(95206) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(95274), Resources2.StringTable.GetString(95342)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(95410) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(95478), Resources2.StringTable.GetString(95546)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(95614) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(95682), Resources2.StringTable.GetString(95750)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(95818) Then
                                    _gateway.FullMode = True
                                End If
                            ' Three companies accepted with either of two keys. OrElse stops at
                            ' the first equal entry, and six company and key combinations succeed.
                            Case Resources2.StringTable.GetString(95886), Resources2.StringTable.GetString(95954), Resources2.StringTable.GetString(96022)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(96090) OrElse ActiveKeyPart2 = Resources2.StringTable.GetString(96158) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(96226), Resources2.StringTable.GetString(96294)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(96362) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(96430), Resources2.StringTable.GetString(96498)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(96566) Then
                                    _gateway.FullMode = True
                                End If
                            ' Last group of this edition. A company hash outside every group
                            ' leaves FullMode False.
                            Case Resources2.StringTable.GetString(96634)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(96702) Then
                                    _gateway.FullMode = True
                                End If
                        End Select
                        ' A match in this edition marks the gateway registered and sets BaseTag to
                        ' DisabledStatus instead of AlternateUssdChannel.
                        If _gateway.FullMode Then
                            ' DisabledStatus is written to BaseTag only on a match; otherwise
                            ' BaseTag keeps the LastTag value set before the Select.
                            _gateway.BaseTag = _gateway.DisabledStatus
                            ' As in the edition above, registering here means the tray block
                            ' disposes any existing notice and creates none.
                            _gateway.RegistrationState = _gateway.RegisteredState
                        End If

                    Case Resources2.StringTable.GetString(96770)
                        If _gateway.FullMode = True Then
                            _gateway.BaseTag = _gateway.BlockedAddress
                            _gateway.RegistrationState = _gateway.RegisteredState
                        End If

                    ' This edition has no assembly exemption either. Company and key decide alone,
                    ' and a match sets BaseTag to AlternateUssdChannel.
                    Case Resources2.StringTable.GetString(96838)
                        ' The company hash picks the group by first match, exactly as in the
                        ' editions above.
                        Select Case ActiveKeyPart1
                            ' A single company and key.
                            Case Resources2.StringTable.GetString(96906)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(96974) Then
                                    _gateway.FullMode = True
                                End If
                            ' First of four consecutive groups of eight company hashes, each with
                            ' its own key entry.
                            Case Resources2.StringTable.GetString(97042), Resources2.StringTable.GetString(97110), Resources2.StringTable.GetString(97178), Resources2.StringTable.GetString(97246),
                                 Resources2.StringTable.GetString(97314), Resources2.StringTable.GetString(97382), Resources2.StringTable.GetString(97450), Resources2.StringTable.GetString(97518)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(97586) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(97654), Resources2.StringTable.GetString(97722), Resources2.StringTable.GetString(97790), Resources2.StringTable.GetString(97858),
                                 Resources2.StringTable.GetString(97926), Resources2.StringTable.GetString(97994), Resources2.StringTable.GetString(98062), Resources2.StringTable.GetString(98130)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(98198) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(98266), Resources2.StringTable.GetString(98334), Resources2.StringTable.GetString(98402), Resources2.StringTable.GetString(98470),
                                 Resources2.StringTable.GetString(98538), Resources2.StringTable.GetString(98606), Resources2.StringTable.GetString(98674), Resources2.StringTable.GetString(98742)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(98810) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(98878), Resources2.StringTable.GetString(98946), Resources2.StringTable.GetString(99014), Resources2.StringTable.GetString(99082),
                                 Resources2.StringTable.GetString(99150), Resources2.StringTable.GetString(99218), Resources2.StringTable.GetString(99286), Resources2.StringTable.GetString(99354)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(99422) Then
                                    _gateway.FullMode = True
                                End If
                            ' 13 company hashes, one key.
                            Case Resources2.StringTable.GetString(99490), Resources2.StringTable.GetString(99558), Resources2.StringTable.GetString(99626), Resources2.StringTable.GetString(99694),
                                 Resources2.StringTable.GetString(99762), Resources2.StringTable.GetString(99830), Resources2.StringTable.GetString(99898), Resources2.StringTable.GetString(99966),
                                 Resources2.StringTable.GetString(100034), Resources2.StringTable.GetString(100102), Resources2.StringTable.GetString(100170), Resources2.StringTable.GetString(100238),
                                 Resources2.StringTable.GetString(100306)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(100374) Then
                                    _gateway.FullMode = True
                                End If
                            ' 12 company hashes, one key.
                            Case Resources2.StringTable.GetString(100442), Resources2.StringTable.GetString(100510), Resources2.StringTable.GetString(100578), Resources2.StringTable.GetString(100646),
                                 Resources2.StringTable.GetString(100714), Resources2.StringTable.GetString(100782), Resources2.StringTable.GetString(100850), Resources2.StringTable.GetString(100918),
                                 Resources2.StringTable.GetString(100986), Resources2.StringTable.GetString(101054), Resources2.StringTable.GetString(101122), Resources2.StringTable.GetString(101190)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(101258) Then
                                    _gateway.FullMode = True
                                End If
                            ' 14 company hashes, one key.
                            Case Resources2.StringTable.GetString(101326), Resources2.StringTable.GetString(101394), Resources2.StringTable.GetString(101462), Resources2.StringTable.GetString(101530),
                                 Resources2.StringTable.GetString(101598), Resources2.StringTable.GetString(101666), Resources2.StringTable.GetString(101734), Resources2.StringTable.GetString(101802),
                                 Resources2.StringTable.GetString(101870), Resources2.StringTable.GetString(101938), Resources2.StringTable.GetString(102006), Resources2.StringTable.GetString(102074),
                                 Resources2.StringTable.GetString(102142), Resources2.StringTable.GetString(102210)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(102278) Then
                                    _gateway.FullMode = True
                                End If
                            ' Five company hashes, one key.
                            Case Resources2.StringTable.GetString(102346), Resources2.StringTable.GetString(102414), Resources2.StringTable.GetString(102482), Resources2.StringTable.GetString(102550),
                                 Resources2.StringTable.GetString(102618)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(102686) Then
                                    _gateway.FullMode = True
                                End If
                            ' 11 company hashes, one key.
                            Case Resources2.StringTable.GetString(102754), Resources2.StringTable.GetString(102822), Resources2.StringTable.GetString(102890), Resources2.StringTable.GetString(102958),
                                 Resources2.StringTable.GetString(103026), Resources2.StringTable.GetString(103094), Resources2.StringTable.GetString(103162), Resources2.StringTable.GetString(103230),
                                 Resources2.StringTable.GetString(103298), Resources2.StringTable.GetString(103366), Resources2.StringTable.GetString(103434)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(103502) Then
                                    _gateway.FullMode = True
                                End If
                            ' Two-company groups and single pairs make up the rest of this
                            ' edition.
                            Case Resources2.StringTable.GetString(103570), Resources2.StringTable.GetString(103638)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(103706) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(103774), Resources2.StringTable.GetString(103842)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(103910) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(103978), Resources2.StringTable.GetString(104046)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(104114) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(104182), Resources2.StringTable.GetString(104250)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(104318) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(104386)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(104454) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(104522)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(104590) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(104658), Resources2.StringTable.GetString(104726)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(104794) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(104862), Resources2.StringTable.GetString(104930)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(104998) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(105066)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(105134) Then
                                    _gateway.FullMode = True
                                End If
                            ' Last group of this edition.
                            Case Resources2.StringTable.GetString(105202)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(105270) Then
                                    _gateway.FullMode = True
                                End If
                        End Select
                        ' This edition sets BaseTag but leaves RegistrationState unchanged. The
                        ' tray handling below therefore still treats the gateway as unregistered.
                        If _gateway.FullMode Then
                            ' This method only ever assigns RegisteredState and never resets it. A
                            ' gateway registered by an earlier call therefore stays registered,
                            ' and its notice is disposed at the end. A first-time match leaves the
                            ' notice to be created, unless the assembly is exempt, or refreshed
                            ' with FullMode True.
                            _gateway.BaseTag = _gateway.AlternateUssdChannel
                        End If

                    ' Last edition with company lists. Like the one above, it leaves
                    ' RegistrationState as it was, and a match sets BaseTag to DisabledStatus.
                    Case Resources2.StringTable.GetString(105338)
                        ' The company hash again picks one group by first match, and only that
                        ' group's key is compared.
                        Select Case ActiveKeyPart1
                            Case Resources2.StringTable.GetString(105406)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(105474) Then
                                    _gateway.FullMode = True
                                End If
                            ' 9 company hashes, one key.
                            Case Resources2.StringTable.GetString(105542), Resources2.StringTable.GetString(105610), Resources2.StringTable.GetString(105678), Resources2.StringTable.GetString(105746),
                                 Resources2.StringTable.GetString(105814), Resources2.StringTable.GetString(105882), Resources2.StringTable.GetString(105950), Resources2.StringTable.GetString(106018),
                                 Resources2.StringTable.GetString(106086)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(106154) Then
                                    _gateway.FullMode = True
                                End If
                            ' 8 company hashes, one key.
                            Case Resources2.StringTable.GetString(106222), Resources2.StringTable.GetString(106290), Resources2.StringTable.GetString(106358), Resources2.StringTable.GetString(106426),
                                 Resources2.StringTable.GetString(106494), Resources2.StringTable.GetString(106562), Resources2.StringTable.GetString(106630), Resources2.StringTable.GetString(106698)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(106766) Then
                                    _gateway.FullMode = True
                                End If
                            ' 10 company hashes, one key.
                            Case Resources2.StringTable.GetString(106834), Resources2.StringTable.GetString(106902), Resources2.StringTable.GetString(106970), Resources2.StringTable.GetString(107038),
                                 Resources2.StringTable.GetString(107106), Resources2.StringTable.GetString(107174), Resources2.StringTable.GetString(107242), Resources2.StringTable.GetString(107310),
                                 Resources2.StringTable.GetString(107378), Resources2.StringTable.GetString(107446)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(107514) Then
                                    _gateway.FullMode = True
                                End If
                            ' Four company hashes, one key.
                            Case Resources2.StringTable.GetString(107582), Resources2.StringTable.GetString(107650), Resources2.StringTable.GetString(107718), Resources2.StringTable.GetString(107786)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(107854) Then
                                    _gateway.FullMode = True
                                End If
                            ' 13 company hashes, one key.
                            Case Resources2.StringTable.GetString(107922), Resources2.StringTable.GetString(107990), Resources2.StringTable.GetString(108058), Resources2.StringTable.GetString(108126),
                                 Resources2.StringTable.GetString(108194), Resources2.StringTable.GetString(108262), Resources2.StringTable.GetString(108330), Resources2.StringTable.GetString(108398),
                                 Resources2.StringTable.GetString(108466), Resources2.StringTable.GetString(108534), Resources2.StringTable.GetString(108602), Resources2.StringTable.GetString(108670),
                                 Resources2.StringTable.GetString(108738)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(108806) Then
                                    _gateway.FullMode = True
                                End If
                            ' 10 company hashes, one key.
                            Case Resources2.StringTable.GetString(108874), Resources2.StringTable.GetString(108942), Resources2.StringTable.GetString(109010), Resources2.StringTable.GetString(109078),
                                 Resources2.StringTable.GetString(109146), Resources2.StringTable.GetString(109214), Resources2.StringTable.GetString(109282), Resources2.StringTable.GetString(109350),
                                 Resources2.StringTable.GetString(109418), Resources2.StringTable.GetString(109486)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(109554) Then
                                    _gateway.FullMode = True
                                End If
                            ' 12 company hashes, one key.
                            Case Resources2.StringTable.GetString(109622), Resources2.StringTable.GetString(109690), Resources2.StringTable.GetString(109758), Resources2.StringTable.GetString(109826),
                                 Resources2.StringTable.GetString(109894), Resources2.StringTable.GetString(109962), Resources2.StringTable.GetString(110030), Resources2.StringTable.GetString(110098),
                                 Resources2.StringTable.GetString(110166), Resources2.StringTable.GetString(110234), Resources2.StringTable.GetString(110302), Resources2.StringTable.GetString(110370)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(110438) Then
                                    _gateway.FullMode = True
                                End If
                            ' 12 company hashes, one key.
                            Case Resources2.StringTable.GetString(110506), Resources2.StringTable.GetString(110574), Resources2.StringTable.GetString(110642), Resources2.StringTable.GetString(110710),
                                 Resources2.StringTable.GetString(110778), Resources2.StringTable.GetString(110846), Resources2.StringTable.GetString(110914), Resources2.StringTable.GetString(110982),
                                 Resources2.StringTable.GetString(111050), Resources2.StringTable.GetString(111118), Resources2.StringTable.GetString(111186), Resources2.StringTable.GetString(111254)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(111322) Then
                                    _gateway.FullMode = True
                                End If
                            ' 14 company hashes, one key.
                            Case Resources2.StringTable.GetString(111390), Resources2.StringTable.GetString(111458), Resources2.StringTable.GetString(111526), Resources2.StringTable.GetString(111594),
                                 Resources2.StringTable.GetString(111662), Resources2.StringTable.GetString(111730), Resources2.StringTable.GetString(111798), Resources2.StringTable.GetString(111866),
                                 Resources2.StringTable.GetString(111934), Resources2.StringTable.GetString(112002), Resources2.StringTable.GetString(112070), Resources2.StringTable.GetString(112138),
                                 Resources2.StringTable.GetString(112206), Resources2.StringTable.GetString(112274)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(112342) Then
                                    _gateway.FullMode = True
                                End If
                            ' 16 company hashes, one key; the longest list in this edition.
                            Case Resources2.StringTable.GetString(112410), Resources2.StringTable.GetString(112478), Resources2.StringTable.GetString(112546), Resources2.StringTable.GetString(112614),
                                 Resources2.StringTable.GetString(112682), Resources2.StringTable.GetString(112750), Resources2.StringTable.GetString(112818), Resources2.StringTable.GetString(112886),
                                 Resources2.StringTable.GetString(112954), Resources2.StringTable.GetString(113022), Resources2.StringTable.GetString(113090), Resources2.StringTable.GetString(113158),
                                 Resources2.StringTable.GetString(113226), Resources2.StringTable.GetString(113294), Resources2.StringTable.GetString(113362), Resources2.StringTable.GetString(113430)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(113498) Then
                                    _gateway.FullMode = True
                                End If
                            ' First of nine consecutive two-company groups that end this edition,
                            ' each with its own key entry.
                            Case Resources2.StringTable.GetString(113566), Resources2.StringTable.GetString(113634)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(113702) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(113770), Resources2.StringTable.GetString(113838)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(113906) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(113974), Resources2.StringTable.GetString(114042)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(114110) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(114178), Resources2.StringTable.GetString(114246)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(114314) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(114382), Resources2.StringTable.GetString(114450)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(114518) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(114586), Resources2.StringTable.GetString(114654)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(114722) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(114790), Resources2.StringTable.GetString(114858)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(114926) Then
                                    _gateway.FullMode = True
                                End If
                            Case Resources2.StringTable.GetString(114994), Resources2.StringTable.GetString(115062)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(115130) Then
                                    _gateway.FullMode = True
                                End If
                            ' Last group of the last company list.
                            Case Resources2.StringTable.GetString(115198), Resources2.StringTable.GetString(115266)
                                If ActiveKeyPart2 = Resources2.StringTable.GetString(115334) Then
                                    _gateway.FullMode = True
                                End If
                        End Select
                        ' As in the branch above, RegistrationState is not changed here.
                        If _gateway.FullMode = True Then
                            ' DisabledStatus replaces the LastTag value only after a match.
                            ' Because RegistrationState is unchanged, the tray block can pass this
                            ' BaseTag to a notice.
                            _gateway.BaseTag = _gateway.DisabledStatus
                        End If

                    Case Resources2.StringTable.GetString(115402)
                        If _gateway.FullMode = True Then
                            _gateway.BaseTag = _gateway.BlockedAddress
                        End If
                End Select
                ' Error 9008 is reported only when all three values were supplied and no stored
                ' entry matched.
                If Not _gateway.FullMode Then
                    ' ReportError gets the code, a message decoded with XorWithRandomKey, a plain
                    ' table string and the current time. It runs before the tray block, so a
                    ' failed check can still create or refresh the notice, with FullMode False.
                    _gateway.ReportError(9008, _gateway.XorWithRandomKey(Resources2.StringTable.GetString(115470)), Resources2.StringTable.GetString(115512), Date.Now)
                End If

            ElseIf _companyName.Length = 0 OrElse _
                _licenseKey.Length = 0 OrElse _
                _licenseTypeName.Length = 0 Then
                ' Error 9009 is reported when some but not all of the three values were given.
                ' When all three are empty, nothing is reported and the check quietly ends
                ' unlicensed.
                If _licenseKey.Length <> 0 OrElse _companyName.Length <> 0 OrElse _licenseTypeName.Length <> 0 Then
                    ' Error 9009 goes through the same ReportError form as 9008, with its own
                    ' decoded message and table string. Example: a key and edition given with an
                    ' empty company name reach here; three empty values do not.
                    _gateway.ReportError(9009, _gateway.XorWithRandomKey(Resources2.StringTable.GetString(115530)), Resources2.StringTable.GetString(115588), Date.Now)
                End If

            End If

            ' With CheckType False the notice is neither created, refreshed nor removed.
            If CheckType = True Then
                ' _initialized and SharedState are shared members of SerialModem, so there is one
                ' notice per process. A notice created through one License is seen, refreshed or
                ' disposed through any other.
                If Not SerialDevice.SerialModem._initialized Then
                    ' The same condition as on the early return decides creation: not registered,
                    ' and not the exempt entry assembly.
                    If Not _gateway.RegistrationState = _gateway.RegisteredState AndAlso Not AssemblyKey = Resources2.StringTable.GetString(115606) Then
                        Try
                            ' FullMode is passed as just computed: True for an edition that
                            ' matched without registering, False for a failed or empty check.
                            SerialDevice.SerialModem.SharedState = New TrayNotifierApp.TrayNotifier(_gateway.FullMode, _companyName, _licenseTypeName, _gateway.Version, _gateway.BaseTag, _gateway.LastTag, _gateway.BlockedAddress, _gateway.DisabledStatus, _gateway.AlternateUssdChannel)
                            SerialDevice.SerialModem._initialized = SerialDevice.SerialModem.SharedState.CreateTrayIcon()
                        Catch ex As Exception
                        End Try
                    End If

                Else
                    ' Once registered, an existing notice is disposed and released.
                    If _gateway.RegistrationState = _gateway.RegisteredState Then
                        Try
                            If SerialDevice.SerialModem.SharedState IsNot Nothing Then
                                SerialDevice.SerialModem.SharedState.Dispose()
                                ' SharedState is cleared after Dispose because the Dispose of this
                                ' class also tests SharedState for Nothing first. A later License
                                ' Dispose therefore skips the notifier released here.
                                SerialDevice.SerialModem.SharedState = Nothing
                            End If
                        Catch ex As Exception
                        End Try
                        ' The flag is cleared even if Dispose threw. A later unregistered check
                        ' can then create a new notice.
                        SerialDevice.SerialModem._initialized = False

                    Else
                        Try
                            If SerialDevice.SerialModem.SharedState IsNot Nothing Then
                                ' For an unregistered gateway that already shows a notice, the
                                ' notice is refreshed with the values just computed rather than
                                ' created again.
                                SerialDevice.SerialModem.SharedState.UpdateTrayInfo(_gateway.FullMode, _companyName, _licenseTypeName, _gateway.Version, _gateway.BaseTag, _gateway.LastTag, _gateway.BlockedAddress, _gateway.DisabledStatus, _gateway.AlternateUssdChannel)
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                End If
            End If
            ' This flag is set only when the full check finishes without an exception. It is not
            ' set on the early full-mode return.
            _gateway.LicenseValidated = True
            ' The result is whatever full mode ended as. Partial or empty credentials therefore
            ' return False, even though no exception occurred.
            ValidateLicense = _gateway.FullMode
        Catch ex As Exception
            ' Any exception is logged with its message and the call returns False. Gateway fields
            ' already changed before the exception keep their new values.
            _gateway.Logger.WriteTimestampedLine(Resources2.StringTable.GetString(115674) & ex.Message, Date.Now)
            ' Returns False on any exception, even when FullMode was already set True before it.
            ' FullMode itself stays True, so the next call takes the early return at the top and
            ' yields True.
            ValidateLicense = False
        End Try
    End Function


End Class


End Namespace
