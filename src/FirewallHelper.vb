' Checks whether Windows Firewall already has an inbound allow rule for a given executable, and
' can add such a rule, both by running netsh. The check reads netsh's verbose rule listing as
' plain text. It splits the listing into blocks on dashed separator lines and tests each block's
' Program, Action, Enabled and Direction fields. Adding a rule starts netsh elevated through the
' shell and judges success by its exit code. Both methods log any exception and return False
' instead of throwing.
Imports System.Diagnostics
Imports System.Text.RegularExpressions

Public Class FirewallHelper
    Public Shared Function IsProgramAllowedInFirewall(exePath As String) As Boolean
        Try
            Dim psi As New ProcessStartInfo() With {
                .FileName = "netsh",
                .Arguments = "advfirewall firewall show rule name=all verbose",
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True
            }

            Dim output As String
            Using proc As New Process() With {
                .StartInfo = psi
            }

                proc.Start()
                ' Output is read to the end before WaitForExit, so a full stdout pipe cannot block
                ' the child; stderr is redirected but never read.
                output = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit()
            End Using

            If String.IsNullOrEmpty(output) Then Return False

            ' Both paths are trimmed and lower-cased, so the comparison ignores case; a null
            ' exePath throws here and the method returns False.
            exePath = exePath.Trim().ToLower()

            ' Lines of five or more dashes split the listing into per-rule blocks; any text before
            ' the first separator becomes a block too.
            Dim rules = Regex.Split(output, "-{5,}")

            For Each rule As String In rules
                Dim hasProgram As Boolean = False
                Dim hasAction As Boolean = False
                Dim hasEnabled As Boolean = False
                Dim hasDirectionIn As Boolean = False

                ' Check Program field
                Dim progMatch = Regex.Match(rule, "Program\s*:\s*(.+)", RegexOptions.IgnoreCase)
                If progMatch.Success Then
                    Dim rulePath As String = progMatch.Groups(1).Value.Trim().ToLower()
                    If rulePath = exePath Then
                        hasProgram = True
                    End If
                End If

                ' Check Action
                If Regex.IsMatch(rule, "Action\s*:\s*Allow", RegexOptions.IgnoreCase) Then
                    hasAction = True
                End If

                ' Check Enabled
                If Regex.IsMatch(rule, "Enabled\s*:\s*Yes", RegexOptions.IgnoreCase) Then
                    hasEnabled = True
                End If

                ' Check Direction
                If Regex.IsMatch(rule, "Direction\s*:\s*In", RegexOptions.IgnoreCase) Then
                    hasDirectionIn = True
                End If

                ' If we found a full match for this rule, return True
                If hasProgram AndAlso hasAction AndAlso hasEnabled AndAlso hasDirectionIn Then
                    Return True
                End If
            Next

            Return False

        Catch ex As Exception
            Logger.Log("Firewall Error", ex)
            Return False
        End Try
    End Function


    Public Shared Function AddProgramToFirewall(ruleName As String, exePath As String) As Boolean
        Try
            ' Quotes are stripped so the values cannot close the quoted name= and program=
            ' arguments early; Nothing becomes an empty string.
            Dim safeRuleName As String = If(ruleName, String.Empty).Replace("""", String.Empty)
            Dim safeExePath As String = If(exePath, String.Empty).Replace("""", String.Empty)
            Dim arguments As String = $"advfirewall firewall add rule name=""{safeRuleName}"" dir=in action=allow program=""{safeExePath}"" enable=yes profile=any"

            ' The runas verb needs UseShellExecute and asks for elevation; declining the prompt
            ' throws, so the method returns False.
            Dim psi As New ProcessStartInfo("netsh", arguments) With {
                .UseShellExecute = True,
                .Verb = "runas",
                .CreateNoWindow = True
            }

            Using proc As New Process() With {
                .StartInfo = psi
            }

                proc.Start()
                proc.WaitForExit()

                Return proc.ExitCode = 0
            End Using
        Catch ex As Exception
            Logger.Log("Firewall Error", ex)
            Return False
        End Try
    End Function
End Class
