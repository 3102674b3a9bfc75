' Runs installer smoke diagnostics for test builds when the first argument is "--installer-test";
' otherwise it returns False so normal startup continues. The second argument picks the case, and
' the third gives the report path. Each case writes a JSON report through WriteReport. Exceptions
' thrown inside the cases are caught and reported with Success=False.
Imports System.IO
Imports System.Text.Json

''' <summary>
''' Smoke entry points used only by installed test builds.
''' </summary>
Friend Module InstallerDiagnostics
	''' <summary>
	''' Runs the requested diagnostic and reports to a per-case file.
	''' </summary>
	Public Function TryRun(args() As String) As Boolean
		If args.Length = 0 OrElse args(0) <> "--installer-test" Then
			Return False
		End If

		' These checks run before the Try block, so their exceptions leave no report file.
		If Not DeploymentSettings.Current.TestBuild Then
			Throw New InvalidOperationException(RalveLin.UserInterface.DialogText.Get("検証版専用です。"))
		End If
		If args.Length < 3 Then
			Throw New ArgumentException("--installer-test info|update|hold reportPath [source]")
		End If

		' The path is resolved before the Try block so the Catch handler can write the failure
		' report there.
		Dim report = Path.GetFullPath(args(2))
		Try
			Select Case args(1)
				Case "info"
					Dim manager As New Velopack.UpdateManager(AppContext.BaseDirectory)
					WriteReport(report, New With {
						.Success = True,
						.Installed = manager.IsInstalled,
						.Version = manager.CurrentVersion?.ToString(),
						.BaseDirectory = AppContext.BaseDirectory,
						.LocalProfile = DeploymentSettings.LocalProfile,
						.LicenseProfile = DeploymentSettings.LicenseProfile
					})
				Case "update", "check"
					Dim service As New UpdateService(args(3))
					service.CheckAndDownloadAsync().GetAwaiter().GetResult()
					If Not service.CanApply Then
						Throw New InvalidOperationException(service.Status)
					End If
					' "check" only records the status, while "update" passes the "info" case
					' arguments and the report path to ApplyForInstallerTest.
					If args(1) = "check" Then
						WriteReport(report, New With {.Success = True, .Status = service.Status})
					Else
						service.ApplyForInstallerTest("--installer-test", "info", report)
					End If
				Case "hold"
					' 別プロセスに適用予約中の状態だけを再現し、適用側が先に離脱することを確認する。
					Using UpdateSafety.AcquireApplicationLease()
						' The report is written while the lease is held, before the 30-second
						' sleep, so another process can read the process ID during that window.
						WriteReport(report, New With {.Success = True, .ProcessId = Process.GetCurrentProcess().Id})
						Threading.Thread.Sleep(30000)
					End Using
				Case "ui"
					Using form As New UpdateForm(New UpdateService(Nothing))
						AddHandler form.Shown,
							Sub()
								' BeginInvoke queues the capture on the message loop, so it runs
								' after the Shown handler returns.
								form.BeginInvoke(CType(
									Sub()
										Try
											' 初回表示では背景の黒窓が露出するため、最終クライアント外観だけを画像化する。
											Using bmp As New Drawing.Bitmap(form.Width, form.Height)
												form.DrawToBitmap(bmp, New Drawing.Rectangle(Drawing.Point.Empty, form.Size))
												' The screenshot is saved beside the report, so
												' report.json becomes report.png.
												bmp.Save(Path.ChangeExtension(report, ".png"), Drawing.Imaging.ImageFormat.Png)
											End Using
											WriteReport(report,
												New With {.Success = True, .Width = form.Width, .Height = form.Height,
													.ButtonText = form.ApplyButton.Text, .ApplyEnabled = form.ApplyButton.Enabled})
										Finally
											' Closing the form in Finally ends Application.Run
											' even when the capture fails.
											form.Close()
										End Try
									End Sub, MethodInvoker))
							End Sub
						Application.Run(form)
					End Using
				Case Else
					Throw New ArgumentException("Unknown installer diagnostic.")
			End Select
		Catch ex As Exception
			WriteReport(report, New With {.Success = False, .Error = ex.Message})
			' A nonzero exit code marks failure, but the function still returns True because the
			' diagnostic was handled.
			Environment.ExitCode = 1
		End Try
		Return True
	End Function

	Private Sub WriteReport(filePath As String, value As Object)
		Directory.CreateDirectory(Path.GetDirectoryName(filePath))
		File.WriteAllText(filePath, JsonSerializer.Serialize(value, New JsonSerializerOptions With {.WriteIndented = True}))
	End Sub
End Module
