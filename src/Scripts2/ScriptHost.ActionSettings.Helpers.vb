' Gives the rest of the class one-call shortcuts to the runtime, the game scripting library, WMI,
' processes, files, web downloads and the INI file. Each method takes its inputs typed as Object,
' does one DirectCast or conversion, and makes one call, so a wrong argument type shows up here as
' InvalidCastException. Some methods form sequences that must run in order: walk an enumerator
' with MoveNext before Current, attach event handlers before starting asynchronous WMI or download
' work, and set ProcessStartInfo fields before StartProcessInfo. IsHolderEmpty and GetHolder both
' read the shared SharedHolder field.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Management

Namespace Scripts2
Partial Public Class ScriptHost
    Partial Public Class ActionSettings

        ''' <summary>
        ''' Looks up entry 47020 of the localized string table; any exception from the lookup is
        ''' caught and the empty string is returned instead, so callers never see this read fail.
        ''' </summary>
        Private Function TryReadString() As String
            Dim result As String
            Try
                result = Localization.StringTable.GetString(47020)
            Catch ex As Exception
                result = ""
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Passes the number straight to the string table and returns the result as Object; unlike
        ''' TryReadString, exceptions from the lookup reach the caller.
        ''' </summary>
        Friend Shared Function GetNativeValue(value As Integer) As Object
            Return Localization.StringTable.GetString(value)
        End Function

        ''' <summary>
        ''' DirectCast only accepts a String or Nothing, so a boxed Integer throws
        ''' InvalidCastException instead of being converted; String.Concat treats Nothing as empty,
        ''' so JoinThree("a", Nothing, "c") gives "ac".
        ''' </summary>
        Friend Shared Function JoinThree(first As Object, second As Object, third As Object) As Object
            Return String.Concat(DirectCast(first, String), DirectCast(second, String), DirectCast(third, String))
        End Function

        ''' <summary>
        ''' A prefix of Nothing throws ArgumentNullException, and an empty prefix always returns
        ''' True.
        ''' </summary>
        Friend Shared Function StartsWithText(text As Object, prefix As Object) As Boolean
            Return DirectCast(text, String).StartsWith(DirectCast(prefix, String))
        End Function

        ''' <summary>
        ''' Call this before GetHolder: DirectCast of Nothing gives Nothing, so GetHolder alone
        ''' would hand back Nothing rather than fail.
        ''' </summary>
        Friend Shared Function IsHolderEmpty() As Boolean
            Return SharedHolder Is Nothing
        End Function

        ''' <summary>
        ''' A SharedHolder value of any type other than ActionSettings throws InvalidCastException
        ''' here.
        ''' </summary>
        Friend Shared Function GetHolder() As ScriptHost.ActionSettings
            Return DirectCast(SharedHolder, ScriptHost.ActionSettings)
        End Function

        Friend Shared Function ResolveObject(value As Object) As Object
            Return Audio.NativeBridge.ComputeMd5Hash(value)
        End Function

        Friend Shared Function JoinTwo(first As Object, second As Object) As Object
            Return String.Concat(DirectCast(first, String), DirectCast(second, String))
        End Function

        ''' <summary>
        ''' SetProjectError loads the exception into the VB Err object, as a VB Catch block does, so
        ''' Err.Number and Err.Description show it until ClearRecordedError runs Err.Clear.
        ''' </summary>
        Friend Shared Sub RecordError(ex As Object)
            Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(DirectCast(ex, Exception))
        End Sub

        Friend Shared Sub ClearRecordedError()
            Err.Clear()
        End Sub

        ''' <summary>
        ''' CBool follows VB rules: numeric zero is False and any other number True, "True"/"False"
        ''' or numeric text parse, and other text throws InvalidCastException.
        ''' </summary>
        Friend Shared Function ToBool(value As Object) As Boolean
            Return CBool(value)
        End Function

        ''' <summary>
        ''' CStr formats with the current culture, so 1.5 can come back as "1,5" where the comma is
        ''' the decimal separator; DateTimeToText and TextToDouble are culture-dependent in the same
        ''' way.
        ''' </summary>
        Friend Shared Function DoubleToText(value As Double) As Object
            Return CStr(value)
        End Function

        ''' <summary>
        ''' Color.FromArgb throws ArgumentException when any of the four components is outside 0 to
        ''' 255.
        ''' </summary>
        Friend Shared Function MakeColor(alpha As Integer, red As Integer, green As Integer, blue As Integer) As Color
            Return Color.FromArgb(alpha, red, green, blue)
        End Function

        Friend Shared Sub DrawRectangle(x As Double, y As Double, width As Double, height As Double, fillColor As Color)
            Overlay.Menu.DrawRectangle(x, y, width, height, fillColor)
        End Sub

        Friend Shared Function GetWhiteColor() As Color
            Return Color.White
        End Function

        Friend Shared Function IsKeyPressed(key As Keys) As Boolean
            Return Audio.NativeBridge.IsKeyDown(key)
        End Function

        ''' <summary>
        ''' The count goes to Script.Wait as milliseconds, pausing the calling script for that long.
        ''' </summary>
        Friend Shared Sub WaitFrames(milliseconds As Integer)
            GTA.Script.Wait(milliseconds)
        End Sub

        ''' <summary>
        ''' Returns the current Process; reading GetProcessorTime before and after a block gives, by
        ''' subtraction, the CPU time the process spent in between.
        ''' </summary>
        Friend Shared Function CurrentProcessHandle() As Object
            Return Process.GetCurrentProcess()
        End Function

        Friend Shared Function GetProcessorTime(proc As Object) As TimeSpan
            Return DirectCast(proc, Process).TotalProcessorTime
        End Function

        Friend Shared Function GetPlayer() As Object
            Return GTA.Game.Player
        End Function

        ''' <summary>
        ''' The player, ped, tasks and entity helpers chain: GetPlayer feeds GetPlayerCharacter,
        ''' whose ped feeds GetPedTask, SetFrozen or DetachEntity, and the tasks object feeds
        ''' ClearAllTasks; passing the wrong link throws InvalidCastException.
        ''' </summary>
        Friend Shared Function GetPlayerCharacter(player As Object) As Object
            Return DirectCast(player, GTA.Player).Character
        End Function

        Friend Shared Function GetPedTask(ped As Object) As Object
            Return DirectCast(ped, GTA.Ped).Task
        End Function

        Friend Shared Sub ClearAllTasks(tasks As Object)
            DirectCast(tasks, GTA.Tasks).ClearAllImmediately()
        End Sub

        Friend Shared Sub SetFrozen(entity As Object, frozen As Boolean)
            DirectCast(entity, GTA.Entity).FreezePosition = frozen
        End Sub

        Friend Shared Sub StopCameraShake()
            GTA.GameplayCamera.StopShaking()
        End Sub

        ''' <summary>
        ''' CType applies InputArgument's conversion from String, so the result can go into the
        ''' argument array that CallNative expects; ToNativeInt and ToNativeFloat do the same for
        ''' numbers.
        ''' </summary>
        Friend Shared Function ToNativeString(text As Object) As Object
            Return CType(DirectCast(text, String), GTA.Native.InputArgument)
        End Function

        Friend Shared Function ToNativeInt(value As Integer) As Object
            Return CType(value, GTA.Native.InputArgument)
        End Function

        Friend Shared Sub InvokeNative(taskId As Integer, first As Object, second As Object, third As Object)
            Audio.NativeBridge.StartAnimationTask(taskId, first, second, third)
        End Sub

        ''' <summary>
        ''' Math.Round(Double) rounds halves to the even neighbour: 2.5 gives 2 and 3.5 gives 4.
        ''' </summary>
        Friend Shared Function RoundValue(value As Double) As Double
            Return System.Math.Round(value)
        End Function

        Friend Shared Function IntToText(value As Integer) As Object
            Return CStr(value)
        End Function

        ''' <summary>
        ''' Needs a String array; an empty array gives "" and Nothing elements count as empty.
        ''' </summary>
        Friend Shared Function JoinArray(parts As Object) As Object
            Return String.Concat(DirectCast(parts, String()))
        End Function

        ''' <summary>
        ''' StrComp returns -1, 0 or 1 and treats Nothing as ""; with textCompare True, "abc"
        ''' against "ABC" gives 0, while the Binary compare gives a non-zero result.
        ''' </summary>
        Friend Shared Function CompareText(first As Object, second As Object, textCompare As Boolean) As Integer
            Return StrComp(DirectCast(first, String), DirectCast(second, String), If(textCompare, CompareMethod.Text, CompareMethod.Binary))
        End Function

        ''' <summary>
        ''' File.Exists returns False rather than throwing for Nothing, empty or malformed paths,
        ''' and when access is denied.
        ''' </summary>
        Friend Shared Function FileExists(path As Object) As Boolean
            Return System.IO.File.Exists(DirectCast(path, String))
        End Function

        Friend Shared Sub ShowSubtitleFor(text As Object, duration As Integer)
            GTA.UI.ShowSubtitle(DirectCast(text, String), duration)
        End Sub

        Friend Shared Function StartProcess(fileName As Object) As Object
            Return Process.Start(DirectCast(fileName, String))
        End Function

        Friend Shared Function GetErrorMessage(ex As Object) As Object
            Return DirectCast(ex, Exception).Message
        End Function

        Friend Shared Function ToText(value As Object) As Object
            Return CStr(value)
        End Function

        ''' <summary>
        ''' In an observer-driven query each result arrives through an ObjectReady event; this pulls
        ''' the object out of that event's arguments.
        ''' </summary>
        Friend Shared Function GetNewObject(args As Object) As Object
            Return DirectCast(args, ObjectReadyEventArgs).NewObject
        End Function

        ''' <summary>
        ''' The ManagementBaseObject indexer throws ManagementException when the object has no
        ''' property of that name.
        ''' </summary>
        Friend Shared Function GetManagementProperty(source As Object, propertyName As Object) As Object
            Return DirectCast(source, ManagementBaseObject)(DirectCast(propertyName, String))
        End Function

        ''' <summary>
        ''' Attach both handlers before GetWithObserver: Get with an observer returns at once and
        ''' raises ObjectReady and Completed later on another thread, so a handler added afterwards
        ''' can miss results.
        ''' </summary>
        Friend Shared Sub AddObjectReadyHandler(observer As Object, handler As Object)
            AddHandler DirectCast(observer, ManagementOperationObserver).ObjectReady, DirectCast(handler, ObjectReadyEventHandler)
        End Sub

        Friend Shared Sub AddCompletedHandler(observer As Object, handler As Object)
            AddHandler DirectCast(observer, ManagementOperationObserver).Completed, DirectCast(handler, CompletedEventHandler)
        End Sub

        Friend Shared Sub GetWithObserver(searcher As Object, observer As Object)
            DirectCast(searcher, ManagementObjectSearcher).Get(DirectCast(observer, ManagementOperationObserver))
        End Sub

        Friend Shared Function GetNow() As DateTime
            Return Now
        End Function

        ''' <summary>
        ''' The synchronous form of Get; walk the returned collection with GetCollectionEnumerator,
        ''' MoveNextObject and GetCurrentObject, then pass the collection to DisposeObject.
        ''' </summary>
        Friend Shared Function GetSearchResults(searcher As Object) As Object
            Return DirectCast(searcher, ManagementObjectSearcher).Get()
        End Function

        Friend Shared Function GetCollectionEnumerator(collection As Object) As Object
            Return DirectCast(collection, ManagementObjectCollection).GetEnumerator()
        End Function

        ''' <summary>
        ''' Current is only meaningful after MoveNextObject has returned True.
        ''' </summary>
        Friend Shared Function GetCurrentObject(enumerator As Object) As Object
            Return DirectCast(enumerator, ManagementObjectCollection.ManagementObjectEnumerator).Current
        End Function

        ''' <summary>
        ''' Converts a WMI DMTF datetime string into a local DateTime.
        ''' </summary>
        Friend Shared Function ParseWmiDateTime(text As Object) As DateTime
            Return ManagementDateTimeConverter.ToDateTime(DirectCast(text, String))
        End Function

        Friend Shared Function DateTimeToText(value As DateTime) As Object
            Return CStr(value)
        End Function

        Friend Shared Function MoveNextObject(enumerator As Object) As Boolean
            Return DirectCast(enumerator, ManagementObjectCollection.ManagementObjectEnumerator).MoveNext()
        End Function

        ''' <summary>
        ''' Works for any IDisposable, such as the WMI collections, processes and the WebClient used
        ''' by the helpers here.
        ''' </summary>
        Friend Shared Sub DisposeObject(target As Object)
            DirectCast(target, IDisposable).Dispose()
        End Sub

        ''' <summary>
        ''' Throws ArgumentOutOfRangeException when the sum falls outside the DateTime range.
        ''' </summary>
        Friend Shared Function AddTime(start As DateTime, span As TimeSpan) As DateTime
            Return start + span
        End Function

        ''' <summary>
        ''' Zero-based; an index equal to the length throws IndexOutOfRangeException.
        ''' </summary>
        Friend Shared Function GetCharAt(text As Object, index As Integer) As Char
            Return DirectCast(text, String).Chars(index)
        End Function

        Friend Shared Function CharToText(value As Char) As Object
            Return CStr(value)
        End Function

        Friend Shared Sub DetachEntity(entity As Object)
            DirectCast(entity, GTA.Entity).Detach()
        End Sub

        ''' <summary>
        ''' VB GetObject returns the COM object for the given path or moniker, using the class name
        ''' to pick the type.
        ''' </summary>
        Friend Shared Function GetComObject(pathName As Object, className As Object) As Object
            Return GetObject(DirectCast(pathName, String), DirectCast(className, String))
        End Function

        Friend Shared Function GetEnumeratorOf(items As Object) As Object
            Return DirectCast(items, IEnumerable).GetEnumerator()
        End Function

        Friend Shared Function GetEnumeratorCurrent(enumerator As Object) As Object
            Return DirectCast(enumerator, IEnumerator).Current
        End Function

        ''' <summary>
        ''' Returns its argument unchanged.
        ''' </summary>
        Friend Shared Function GetObjectCopy(value As Object) As Object
            Return value
        End Function

        ''' <summary>
        ''' VB &amp; converts both operands to String with Nothing as empty, so 1 &amp; 2 gives
        ''' "12", while AddValues(1, 2) gives 3.
        ''' </summary>
        Friend Shared Function ConcatObjects(first As Object, second As Object) As Object
            Return first & second
        End Function

        ''' <summary>
        ''' LateGet finds the member by name at run time; each array argument must have the cast
        ''' type or be Nothing, and positions flagged in copyBack get ByRef results written back
        ''' into the arguments array.
        ''' </summary>
        Friend Shared Function LateGetMember(target As Object, targetType As Type, memberName As Object, arguments As Object, argumentNames As Object, typeArguments As Object, copyBack As Object) As Object
            Return Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(target, targetType, DirectCast(memberName, String), DirectCast(arguments, Object()), DirectCast(argumentNames, String()), DirectCast(typeArguments, Type()), DirectCast(copyBack, Boolean()))
        End Function

        Friend Shared Function MoveNextItem(enumerator As Object) As Boolean
            Return DirectCast(enumerator, IEnumerator).MoveNext()
        End Function

        ''' <summary>
        ''' Properties feeds GetPropertyEnumerator, then MoveNextProperty, GetCurrentProperty,
        ''' GetPropertyName and GetPropertyValue; together they list each property name and value of
        ''' a WMI object.
        ''' </summary>
        Friend Shared Function GetProperties(source As Object) As Object
            Return DirectCast(source, ManagementBaseObject).Properties
        End Function

        Friend Shared Function GetPropertyName(data As Object) As Object
            Return DirectCast(data, PropertyData).Name
        End Function

        Friend Shared Function GetPropertyValue(data As Object) As Object
            Return DirectCast(data, PropertyData).Value
        End Function

        Friend Shared Function JoinFour(first As Object, second As Object, third As Object, fourth As Object) As Object
            Return String.Concat(DirectCast(first, String), DirectCast(second, String), DirectCast(third, String), DirectCast(fourth, String))
        End Function

        Friend Shared Function MoveNextProperty(enumerator As Object) As Boolean
            Return DirectCast(enumerator, PropertyDataCollection.PropertyDataEnumerator).MoveNext()
        End Function

        Friend Shared Function GetCurrentProperty(enumerator As Object) As Object
            Return DirectCast(enumerator, PropertyDataCollection.PropertyDataEnumerator).Current
        End Function

        Friend Shared Function GetPropertyEnumerator(collection As Object) As Object
            Return DirectCast(collection, PropertyDataCollection).GetEnumerator()
        End Function

        Friend Shared Function ContainsText(text As Object, part As Object) As Boolean
            Return DirectCast(text, String).Contains(DirectCast(part, String))
        End Function

        Friend Shared Function GetLength(text As Object) As Integer
            Return DirectCast(text, String).Length
        End Function

        Friend Shared Sub ShowSubtitleText(text As Object)
            GTA.UI.ShowSubtitle(DirectCast(text, String))
        End Sub

        ''' <summary>
        ''' Hands section, key and a Boolean flag to the INI file's eas; ForwardEar is the same
        ''' shape but passes a string value to ear.
        ''' </summary>
        Friend Shared Sub ForwardEas(host As Object, section As Object, entryKey As Object, flag As Boolean)
            DirectCast(host, App.Ini.IniFile).eas(DirectCast(section, String), DirectCast(entryKey, String), flag)
        End Sub

        ''' <summary>
        ''' Late-bound + adds two numbers, concatenates two strings, and adds numerically when one
        ''' side is numeric text: 1 + "2" gives 3.
        ''' </summary>
        Friend Shared Function AddValues(first As Object, second As Object) As Object
            Return first + second
        End Function

        ''' <summary>
        ''' LateCall with ignoreReturn True allows calling a Sub and discards any return value.
        ''' </summary>
        Friend Shared Function LateCallMember(target As Object, targetType As Type, memberName As Object, arguments As Object, argumentNames As Object, typeArguments As Object, copyBack As Object, ignoreReturn As Boolean) As Object
            Return Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall(target, targetType, DirectCast(memberName, String), DirectCast(arguments, Object()), DirectCast(argumentNames, String()), DirectCast(typeArguments, Type()), DirectCast(copyBack, Boolean()), ignoreReturn)
        End Function

        Friend Shared Sub SetWebProxy(client As Object, proxy As Object)
            DirectCast(client, System.Net.WebClient).Proxy = DirectCast(proxy, System.Net.IWebProxy)
        End Sub

        ''' <summary>
        ''' Add this handler before DownloadTextAsync: the download returns at once and delivers its
        ''' text through DownloadStringCompleted, whose arguments should pass IsCancelled2 and
        ''' GetAsyncError before the result is read.
        ''' </summary>
        Friend Shared Sub AddDownloadCompletedHandler(client As Object, handler As Object)
            AddHandler DirectCast(client, System.Net.WebClient).DownloadStringCompleted, DirectCast(handler, System.Net.DownloadStringCompletedEventHandler)
        End Sub

        Friend Shared Sub DownloadTextAsync(client As Object, address As Object)
            DirectCast(client, System.Net.WebClient).DownloadStringAsync(DirectCast(address, Uri))
        End Sub

        Friend Shared Function IsCancelled2(args As Object) As Boolean
            Return DirectCast(args, System.ComponentModel.AsyncCompletedEventArgs).Cancelled
        End Function

        Friend Shared Function GetAsyncError(args As Object) As Object
            Return DirectCast(args, System.ComponentModel.AsyncCompletedEventArgs).Error
        End Function

        ''' <summary>
        ''' Splits on each of the given characters; adjacent separators yield empty entries, so
        ''' "a,,b" split on "," gives three parts.
        ''' </summary>
        Friend Shared Function SplitText(text As Object, separators As Object) As Object
            Return DirectCast(text, String).Split(DirectCast(separators, Char()))
        End Function

        Friend Shared Sub ForwardEar(host As Object, section As Object, entryKey As Object, entryValue As Object)
            DirectCast(host, App.Ini.IniFile).ear(DirectCast(section, String), DirectCast(entryKey, String), DirectCast(entryValue, String))
        End Sub

        Friend Shared Function GetCoreValue() As Object
            Return Audio.NativeBridge.GetRandom()
        End Function

        ''' <summary>
        ''' NextRandom and NextRandomInRange need a Random instance; GetCoreValue returns the
        ''' bridge's GetRandom result.
        ''' </summary>
        Friend Shared Function NextRandom(generator As Object) As Integer
            Return DirectCast(generator, Random).Next()
        End Function

        ''' <summary>
        ''' CInt rounds halves to even, so "2.5" gives 2, and non-numeric text throws
        ''' InvalidCastException; ParseInt rejects "2.5" with FormatException instead.
        ''' </summary>
        Friend Shared Function TextToInteger(text As Object) As Integer
            Return CInt(DirectCast(text, String))
        End Function

        Friend Shared Function TextToDouble(text As Object) As Double
            Return CDbl(DirectCast(text, String))
        End Function

        Friend Shared Function TrimText(text As Object) As Object
            Return DirectCast(text, String).Trim()
        End Function

        ''' <summary>
        ''' minValue is inclusive and maxValue exclusive: Next(1, 4) returns 1, 2 or 3, and minValue
        ''' greater than maxValue throws.
        ''' </summary>
        Friend Shared Function NextRandomInRange(generator As Object, minValue As Integer, maxValue As Integer) As Integer
            Return DirectCast(generator, Random).Next(minValue, maxValue)
        End Function

        ''' <summary>
        ''' The ProcessStartInfo setters must run before StartProcessInfo; CreateNoWindow only takes
        ''' effect when UseShellExecute is False.
        ''' </summary>
        Friend Shared Sub SetWindowStyle(info As Object, style As ProcessWindowStyle)
            DirectCast(info, ProcessStartInfo).WindowStyle = style
        End Sub

        Friend Shared Sub SetCreateNoWindow(info As Object, noWindow As Boolean)
            DirectCast(info, ProcessStartInfo).CreateNoWindow = noWindow
        End Sub

        Friend Shared Sub SetUseShellExecute(info As Object, useShell As Boolean)
            DirectCast(info, ProcessStartInfo).UseShellExecute = useShell
        End Sub

        Friend Shared Sub SetArguments(info As Object, arguments As Object)
            DirectCast(info, ProcessStartInfo).Arguments = DirectCast(arguments, String)
        End Sub

        Friend Shared Function StartProcessInfo(info As Object) As Object
            Return Process.Start(DirectCast(info, ProcessStartInfo))
        End Function

        Friend Shared Function GetRunningAssembly() As Object
            Return System.Reflection.Assembly.GetExecutingAssembly()
        End Function

        ''' <summary>
        ''' Combined with GetRunningAssembly and GetFileNameOnly, this yields the path and then the
        ''' bare file name of the running assembly.
        ''' </summary>
        Friend Shared Function GetAssemblyLocation(asm As Object) As Object
            Return DirectCast(asm, System.Reflection.Assembly).Location
        End Function

        Friend Shared Function GetFileNameOnly(path As Object) As Object
            Return System.IO.Path.GetFileName(DirectCast(path, String))
        End Function

        Friend Shared Function ToLowerText(text As Object) As Object
            Return DirectCast(text, String).ToLower()
        End Function

        ''' <summary>
        ''' With SearchOption.AllDirectories the search also covers every subfolder.
        ''' </summary>
        Friend Shared Function GetFilesIn(directory As Object, pattern As Object, searchOption As System.IO.SearchOption) As Object
            Return DirectCast(directory, System.IO.DirectoryInfo).GetFiles(DirectCast(pattern, String), searchOption)
        End Function

        Friend Shared Function GetFullName(info As Object) As Object
            Return DirectCast(info, System.IO.FileSystemInfo).FullName
        End Function

        Friend Shared Sub DeleteFileInfo(info As Object)
            DirectCast(info, System.IO.FileInfo).Delete()
        End Sub

        ''' <summary>
        ''' File.Delete does not throw when the file is missing, but does throw when it is in use or
        ''' read-only.
        ''' </summary>
        Friend Shared Sub DeleteFile(path As Object)
            System.IO.File.Delete(DirectCast(path, String))
        End Sub

        Friend Shared Function GetCameraPosition() As GTA.Math.Vector3
            Return GTA.GameplayCamera.Position
        End Function

        ''' <summary>
        ''' Returns the entities within the radius of the position; CheckHandleValid then tests each
        ''' one through the bridge.
        ''' </summary>
        Friend Shared Function FindNearbyEntities(position As GTA.Math.Vector3, radius As Single) As Object
            Return GTA.World.GetNearbyEntities(position, radius)
        End Function

        Friend Shared Function CheckHandleValid(entity As Object) As Boolean
            Return Audio.NativeBridge.IsEntityValid(entity)
        End Function

        Friend Shared Function GetEntityHandle(entity As Object) As Integer
            Return DirectCast(entity, GTA.Entity).Handle
        End Function

        Friend Shared Sub SetVisible(entity As Object, visible As Boolean)
            DirectCast(entity, GTA.Entity).IsVisible = visible
        End Sub

        Friend Shared Sub SetAlpha(entity As Object, alphaValue As Integer)
            DirectCast(entity, GTA.Entity).Alpha = alphaValue
        End Sub

        Friend Shared Function ParseInt(text As Object) As Integer
            Return Integer.Parse(DirectCast(text, String))
        End Function

        Friend Shared Sub ClearDjState(menu As Object)
            DirectCast(menu, Overlay.Menu).SaveSelection()
        End Sub

        Friend Shared Function GetDjValue(page As Object, childName As Object) As Object
            Return DirectCast(page, Overlay.Menu.MenuPage).FindChildByName(DirectCast(childName, String))
        End Function

        Friend Shared Function ToNativeFloat(value As Double) As Object
            Return CType(value, GTA.Native.InputArgument)
        End Function

        ''' <summary>
        ''' Calls the native with an InputArgument array built from ToNativeString, ToNativeInt and
        ''' ToNativeFloat; the array must be of that exact type.
        ''' </summary>
        Friend Shared Sub CallNative(hash As GTA.Native.Hash, arguments As Object)
            GTA.Native.Function.Call(hash, DirectCast(arguments, GTA.Native.InputArgument()))
        End Sub

        Friend Shared Sub SetCameraHeading(heading As Single)
            GTA.GameplayCamera.RelativeHeading = heading
        End Sub

        Friend Shared Function ReadUserInput(maxLength As Integer) As Object
            Return GTA.Game.GetUserInput(maxLength)
        End Function

        Friend Shared Function ToUpperText(text As Object) As Object
            Return DirectCast(text, String).ToUpper()
        End Function

        ''' <summary>
        ''' An empty oldValue throws ArgumentException, and a newValue of Nothing removes each
        ''' match.
        ''' </summary>
        Friend Shared Function ReplaceText(text As Object, oldValue As Object, newValue As Object) As Object
            Return DirectCast(text, String).Replace(DirectCast(oldValue, String), DirectCast(newValue, String))
        End Function

        Friend Shared Sub StartFaRoutine()
            k.Bootstrap.gbi()
        End Sub

    End Class
End Class
End Namespace
