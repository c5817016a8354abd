Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database

''' <summary>
''' A run of a workflow with a Vortex Mix task on the instrument stand-in's vortex mixer,
''' through the program's run screens as RunAsUser drives them.
''' </summary>
Partial Public Class RunTests

    ''' <summary>
    ''' Workflow > Run of a Vortex Mix of the tubes of a vortex mixer vial rack on the mixer at deck
    ''' position 4 (its tag's serial 1234), the mixer cabled to the accessory bus at address 1 (its
    ''' EEPROM serial 1234): the run's deck scan reads the mixer's serial and the rack on it, the
    ''' run finds the mixer on the bus by that serial, the task sets it going at the task's speed
    ''' and time, and the run completes.
    ''' </summary>
    <Fact>
    Public Sub AVortexMixRunsOnTheMixerTheRacksSerialMatches()
        Dim tubes As String = String.Concat(Enumerable.Range(0, 24).Select(Function(i) String.Format("<Object Volume=""{0}:1000"" />", i)))
        Dim messages As List(Of String) = RunOnDeck("Vortex Test",
            "<Rack ObjHeight=""40"" Index=""3"" ClassID=""0030"" Position=""3"" SetVolume=""2000"" />",
            "<DeckGroup GroupNo=""1"" ObjType=""TUBE"" StartPos=""0"" EndPos=""23"" StartRack=""3"" EndRack=""3"" RecordBarcodes=""False"" ObjCapped=""Yes"" ObjCount=""24"" Description="""" Name="""" NeedleToBaseOffset=""-1"" EnableVolumeValidation=""Enabled""><Objects>" & tubes & "</Objects></DeckGroup>",
            "<Task TaskID=""TKD016"" Name=""Vortex Mix"" GroupNo=""0"" TaskNo=""0"" InputGroupIndex=""-3"" AuxGroupIndex=""-3"" OutputGroupIndex=""1"">" &
            "<Variables><Variable Name=""MIX_TIME"" Value=""2"" /><Variable Name=""MIX_SPEED"" Value=""600"" /><Variable Name=""WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING"" Value=""Yes"" /></Variables></Task>",
            "--rack 4=7505:1234:0030 --bus 1=7505:1234 --verbose")

        Assert.Contains(messages, Function(m) m.Contains("Workflow Completed"))
        Assert.Contains(Events(WFData.UofW.WfRun.GetAll().ToList().Last()), Function(e) e.TaskName = "Vortex Mix")
        SyncLock DeckTests.Frames
            Assert.Contains("-> ,v,0,00001234,", DeckTests.Frames)
            Assert.Contains("<- M,1,1,1S600<EOT>", DeckTests.Frames)
            Assert.Contains("<- M,1,1,1T2<EOT>", DeckTests.Frames)
            Assert.Contains("<- M,1,1,1G<EOT>", DeckTests.Frames)
        End SyncLock
    End Sub
End Class
