/*
 * Tests how NvsOptionsDialog validates and stores its settings by driving its controls by name
 * while it is shown modally. Run gives each test one STA thread and one dialog instance, so each
 * Show call in a test reopens the same dialog. Show runs one step per timer tick, and closes and
 * counts each message box. Props reads the stored results.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Windows.Forms;
using TELDEDOR.HostTools.NvsApp;
using Xunit;
using Timer = System.Windows.Forms.Timer;

public class NvsOptionsDialogTests
{
    NvsOptionsDialog dialog;
    /// <summary>
    /// Running count of message boxes closed across all Show calls in one test.
    /// </summary>
    int boxes;

    T Find<T>(string name) where T : Control => (T)dialog.Controls.Find(name, true)[0];
    void Set(string name, int v) => Find<NumericUpDown>(name).Value = v;
    void Tick(string name) => Find<CheckBox>(name).Checked = true;
    void Click(string name) => Find<Button>(name).PerformClick();
    bool On(string name) => Find<NumericUpDown>(name).Enabled;
    /// <summary>
    /// Space-separated values of the dialog's own public properties. In the tests' expected
    /// strings, the fourth to tenth values are Miso, Clock, Wp, Scl, Sda, Subsystem and ChipSelect.
    /// </summary>
    string Props() => string.Join(" ", typeof(NvsOptionsDialog)
        .GetProperties(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly).Select(p => p.GetValue(dialog)));

    // Runs body with a new dialog on one UI thread; fails instead of hanging.
    void Run(Action body)
    {
        Exception err = null;
        // The dialog is created here so that its window belongs to the same STA thread that later
        // calls ShowDialog. An exception is saved for the test thread.
        var t = new Thread(() => { try { dialog = new NvsOptionsDialog(); body(); } catch (Exception e) { err = e; } }) { IsBackground = true };
        t.SetApartmentState(ApartmentState.STA);
        t.Start();
        Assert.True(t.Join(30000), "dialog hung");
        if (err != null) ExceptionDispatchInfo.Capture(err).Throw();
    }

    // Shows the dialog modally and runs one step per tick while it is open; a second timer closes and counts each MessageBox.
    DialogResult Show(params Action[] steps)
    {
        var queue = new Queue<Action>(steps);
        Exception err = null;
        using (var stepper = new Timer { Interval = 100 })
        using (var closer = new Timer { Interval = 50 })
        {
            // Closes at most one visible form other than the dialog on each tick, such as a
            // validation message box, and counts it.
            closer.Tick += (s, e) => { foreach (Form f in Application.OpenForms) if (f != dialog && f.Visible) { boxes++; f.Close(); break; } };
            stepper.Tick += (s, e) =>
            {
                if (!dialog.Visible) return;
                // If a step throws, or a tick finds no steps left while the dialog is open, the
                // dialog is closed so that ShowDialog returns and the error is rethrown.
                try { if (queue.Count == 0) throw new Exception("dialog still open after the last step"); queue.Dequeue()(); }
                catch (Exception ex) { err = ex; queue.Clear(); dialog.Close(); }
            };
            stepper.Start(); closer.Start();
            var r = dialog.ShowDialog();
            if (err != null) ExceptionDispatchInfo.Capture(err).Throw();
            Assert.True(queue.Count == 0, "dialog closed before its last step");
            return r;
        }
    }

    [Fact]
    public void DuplicatePiosInTickedGroupKeepDialogOpenAndOldValues() => Run(() =>
    {
        // With the flash group ticked and Miso and Clock both 5, OK shows one box, the dialog
        // stays open, and every property keeps its default.
        var r = Show(
            () => { Tick("checkBoxApplyFlashPio"); Set("numericPioMiso", 5); Set("numericPioClock", 5); Click("buttonOK"); },
            () =>
            {
                Assert.Equal(1, boxes); Assert.Equal("False False False 0 0 0 0 0 4 0 False False", Props());
                // The E2 group with Wp and Sda both 1 is rejected the same way. Setting Sda to 3
                // then lets the third OK close the dialog.
                Set("numericPioClock", 6); Tick("checkBoxApplyE2Pio"); Set("numericPioWp", 1); Set("numericPioScl", 2); Set("numericPioSda", 1); Click("buttonOK");
            },
            () => { Assert.Equal(2, boxes); Assert.Equal("False False False 0 0 0 0 0 4 0 False False", Props()); Set("numericPioSda", 3); Click("buttonOK"); });
        Assert.Equal(DialogResult.OK, r);
        Assert.Equal(2, boxes);
        // Values and flags for both ticked groups are stored only after the OK that passes
        // validation.
        Assert.Equal("True True False 5 6 1 2 3 4 0 False False", Props());
    });

    [Fact]
    public void UntickedGroupsAreNotCheckedAndTheirValuesStored() => Run(() =>
    {
        // Duplicates in unticked groups raise no box, and every value is stored anyway.
        var r = Show(() =>
        {
            Set("numericPioMiso", 7); Set("numericPioClock", 7); Set("numericPioWp", 9); Set("numericPioScl", 9); Set("numericPioSda", 9);
            Set("numericSubsystem", 12); Set("numericChipSelect", 3); Tick("checkBoxNoVerify"); Click("buttonOK");
        });
        Assert.Equal(DialogResult.OK, r);
        Assert.Equal(0, boxes);
        Assert.Equal("False False False 7 7 9 9 9 12 3 False True", Props());
    });

    [Fact]
    public void CancelKeepsAcceptedValuesAndNextShowingStartsFromThem() => Run(() =>
    {
        Show(() =>
        {
            // Numeric fields stay disabled while their group's box is unticked.
            Assert.False(On("numericPioMiso") || On("numericPioWp") || On("numericSubsystem"));
            Tick("checkBoxApplyFlashPio"); Set("numericPioMiso", 1); Set("numericPioClock", 2); Set("numericPioWp", 3); Click("buttonOK");
        });
        var accepted = Props();
        Assert.Equal("True False False 1 2 3 0 0 4 0 False False", accepted);
        // Ticks and edits made before Cancel are discarded, and the properties keep the accepted
        // values.
        var r = Show(() =>
        {
            Tick("checkBoxApplyE2Pio"); Tick("checkBoxApplyDeviceId"); Tick("checkBoxNoCheckBeforeBurn");
            Set("numericPioMiso", 8); Set("numericPioWp", 8); Set("numericPioScl", 9); Set("numericSubsystem", 9); Click("buttonCancel");
        });
        Assert.Equal(DialogResult.Cancel, r);
        Assert.Equal(accepted, Props());
        Show(() =>
        {
            // The third showing rebuilds its controls from the accepted values, and the edits to 8
            // and 9 made before Cancel are gone.
            Assert.True(Find<CheckBox>("checkBoxApplyFlashPio").Checked && On("numericPioMiso") && On("numericPioClock"));
            Assert.False(Find<CheckBox>("checkBoxApplyE2Pio").Checked || Find<CheckBox>("checkBoxNoCheckBeforeBurn").Checked);
            Assert.False(On("numericPioWp") || On("numericPioScl") || On("numericPioSda") || On("numericSubsystem") || On("numericChipSelect"));
            Assert.Equal(new[] { 1m, 2m, 3m, 0m, 4m }, new[] { "numericPioMiso", "numericPioClock", "numericPioWp", "numericPioScl", "numericSubsystem" }.Select(n => Find<NumericUpDown>(n).Value));
            Click("buttonCancel");
        });
    });
}
