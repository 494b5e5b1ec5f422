' Runs each built console sample against the simulated 81150 driver and checks both what it
' printed and the instrument settings it left behind. Run invokes a program's entry point with
' Console redirected and asserts on the banner, error and exit lines common to every sample. Each
' test then opens Channel1 through a new session on the same resource name without reset and
' compares its settings with the values that program is expected to have applied.
Imports System.IO
Imports System.Reflection
Imports Agilent.Agilent81150.Interop
Imports Xunit

' Console is global, so these tests stay in one class and run one at a time.
Public Class ProgramTests

   ' Runs a program's Main as built, with Enter typed at the end, and returns what it printed.
   Private Shared Function Run(assemblyName As String) As String
      ' EntryPoint is the program's shared Main, so Invoke below passes Nothing as the target.
      Dim entry = Assembly.Load(assemblyName).EntryPoint
      Dim output As New StringWriter()
      Dim oldOut = Console.Out, oldIn = Console.In
      Console.SetOut(output)
      ' One line of input answers the closing prompt's read as if Enter were pressed.
      Console.SetIn(New StringReader(vbLf))
      Try
         ' Main may be declared with no parameters or with a String() args; the latter gets an
         ' empty array.
         entry.Invoke(Nothing, If(entry.GetParameters().Length = 0, Nothing, New Object() {New String() {}}))
      Finally
         ' Restoring in Finally keeps a thrown Main from leaving later tests writing into this
         ' StringWriter.
         Console.SetOut(oldOut)
         Console.SetIn(oldIn)
      End Try
      Dim text = output.ToString()
      ' Collapses padded alignment, so "Identifier:  SimulatedDriver" with two spaces still
      ' matches.
      Assert.Contains("Identifier: SimulatedDriver", text.Replace("  ", " "))
      Assert.Contains("SIM81150", text)
      Assert.Contains("ErrorQuery: 0, No error", text)
      Assert.Contains("Press Enter to Exit", text)
      Assert.DoesNotContain("Exception Error", text)
      Return text
   End Function

   ' Opens a new simulated session on the resource, without reset, and returns Channel1.
   Private Shared Function Channel1(resourceName As String) As IAgilent81150Channel2
      Dim driver As New Agilent81150Class()
      driver.Initialize(resourceName, False, False, "Simulate=true")
      Return driver.Channels2.Item2("Channel1")
   End Function

   ''' <summary>
   ''' Shared by both pulse-width samples, which differ only in output function and PWM internal
   ''' shape.
   ''' </summary>
   Private Shared Sub AssertPulseWidthMod(ch As IAgilent81150Channel2, func As Agilent81150OutputFunctionEnum, pwmFunc As Agilent81150PWMInternalFunctionEnum)
      Assert.Equal(50.0, ch.Output.Load)
      Assert.Equal(func, ch.Output.Function)
      Assert.Equal(5000.0, ch.Output.Frequency)
      Assert.Equal(35.0, ch.Pulse.DutyCycle)
      Assert.Equal(pwmFunc, ch.PWM.InternalFunction)
      Assert.Equal(2.0, ch.PWM.InternalFrequency)
      Assert.Equal(15.0, ch.PWM.DeviationDutyCycles)
      Assert.Equal(Agilent81150PWMSourceEnum.Agilent81150PWMSourceInternal, ch.PWM.Source)
      Assert.True(ch.PWM.Enabled)
      Assert.True(ch.Output.Enabled)
   End Sub

   <Fact>
   Public Sub PulseWidthModVbSetsSquareWithSinePwm()
      Dim text = Run("App")
      Assert.Contains("Serial#: SIM-GPIB0::20::INSTR", text)
      Assert.Contains("Closing initialized driver...", text)
      ' Same resource the program used, as its printed serial shows.
      Dim ch = Channel1("GPIB0::20::INSTR")
      AssertPulseWidthMod(ch, Agilent81150OutputFunctionEnum.Agilent81150OutputFunctionSquare, Agilent81150PWMInternalFunctionEnum.Agilent81150PWMInternalFunctionSine)
      Assert.Equal(0.0, ch.Output.Voltage.Low)
      Assert.Equal(5.0, ch.Output.Voltage.High)
   End Sub

   <Fact>
   Public Sub PulseWidthDemoCsSetsPulseWithTrianglePwm()
      Run("PulseWidthDemo")
      ' This sample addresses a different resource than the VB ones.
      Dim ch = Channel1("GPIB1::13::INSTR")
      AssertPulseWidthMod(ch, Agilent81150OutputFunctionEnum.Agilent81150OutputFunctionPulse, Agilent81150PWMInternalFunctionEnum.Agilent81150PWMInternalFunctionTriangle)
      Assert.Equal(5.0, ch.Output.Voltage.Amplitude)
   End Sub

   <Fact>
   Public Sub AMLowLevelSetsSineWithSineAm()
      Dim text = Run("AMLowLevel")
      Assert.Contains("Closing initialized driver...", text)
      Dim ch = Channel1("GPIB0::20::INSTR")
      Assert.True(ch.Output.Enabled)
      Assert.Equal(50.0, ch.Output.Impedance)
      Assert.Equal(Ivi.Fgen.Interop.IviFgenWaveformEnum.IviFgenWaveformSine, ch.StandardWaveform.Waveform)
      Assert.Equal(5000.0, ch.StandardWaveform.Frequency)
      Assert.Equal(5.0, ch.StandardWaveform.Amplitude)
      Assert.Equal(Ivi.Fgen.Interop.IviFgenAMInternalWaveformEnum.IviFgenAMInternalWaveformSine, ch.AM.InternalWaveform)
      Assert.Equal(200.0, ch.AM.InternalFrequency)
      Assert.Equal(80.0, ch.AM.InternalDepth)
      Assert.True(ch.AM.Enabled)
   End Sub

   ' Each VB program drains the queue with its own ReadInstrumentError.
   <Theory>
   <InlineData("App")>
   <InlineData("AMLowLevel")>
   Public Sub QueuedInstrumentErrorIsReadBeforeNoError(assemblyName As String)
      ' An out-of-range depth set on the simulated session before the run should leave a -222
      ' error queued.
      Channel1("GPIB0::20::INSTR").AM.InternalDepth = 150
      Dim text = Run(assemblyName)
      Dim outOfRange = text.IndexOf("ErrorQuery: -222, Data out of range")
      ' A missing line gives -1 and fails; otherwise the -222 line must come no later than the
      ' first "No error" line.
      Assert.InRange(outOfRange, 0, text.IndexOf("ErrorQuery: 0, No error"))
   End Sub

End Class
