// Manage Templates: frmEditTemplate as mnuEditTemplates opens it (below addPrinoLioMenus, which names WPF),
// writing .sms files in the database's template folder through the file dialogs.
using System;
using System.IO;
using System.Windows.Forms;
using SMSActPlugin;
using Xunit;

/// <summary>
/// Each test shows a new frmEditTemplate over a new FormDriver desktop, and Dispose releases the
/// driver.
/// </summary>
public class TemplateTests : IDisposable
{
    readonly FormDriver run = new FormDriver();
    readonly frmEditTemplate form;

    public TemplateTests()
    {
        form = new frmEditTemplate(run.Desktop.al);
        form.Show();
    }

    public void Dispose() => run.Dispose();

    RichTextBox Editor => FormDriver.Get<RichTextBox>(form, "richTextBox1");
    /// <summary>
    /// The trailing backslash is trimmed because Path.Combine adds its own separator. Under Mono
    /// that separator is "/", and a kept "\" would become part of the file name.
    /// </summary>
    string Template(string name) => Path.Combine(run.Desktop.al.templatepath.TrimEnd('\\'), name);

    [Fact]
    public void Template_IsCreatedWithAMergeField_AndEdited()
    {
        FormDriver.Click(form, "tsBtnNew_Click");
        Editor.Text = "Hello ";
        Editor.SelectionStart = Editor.TextLength;
        // The field is inserted at the caret, which is set to the end, so "Hello " becomes "Hello
        // [C:First Name]".
        FormDriver.Click(form, "btnInsertField_Click");
        // The name answered to the save dialog has no extension, yet the file written is
        // Welcome.sms, and that name appears in the form title.
        run.FileName(Template("Welcome"));
        FormDriver.Click(form, "tsBtnSave_ButtonClick");

        Assert.Equal("Hello [C:First Name]", File.ReadAllText(Template("Welcome.sms")));
        Assert.Equal("PrinoLio! - Welcome.sms", form.Text);

        FormDriver.Click(form, "tsBtnNew_Click");
        run.FileName(Template("Welcome.sms"));
        FormDriver.Click(form, "tsBtnOpen_Click");
        Assert.Equal("Hello [C:First Name]", Editor.Text);
        Editor.Text = "Hello again";
        FormDriver.Click(form, "tsBtnSave_ButtonClick");
        Assert.Equal("Hello again", File.ReadAllText(Template("Welcome.sms")));
    }

    [Fact]
    public void UnsavedEdits_AreOfferedForSaving_BeforeNewClearsThem_AndACancelledSaveAsKeepsTheFormOpen()
    {
        FormDriver.Click(form, "tsBtnNew_Click");
        Editor.Text = "Draft";
        // Cancel on the "Save template?" question stops New and leaves the draft in place.
        run.Answer(DialogResult.Cancel);
        FormDriver.Click(form, "tsBtnNew_Click");
        Assert.Equal("Draft", Editor.Text);
        Assert.Contains("Save template?", run.Shown[0]);

        // Yes to the question followed by a save dialog that returns no name cancels the closing
        // and keeps the draft.
        run.Answer(DialogResult.Yes).FileName(null);
        var closing = new FormClosingEventArgs(CloseReason.UserClosing, false);
        FormDriver.Call(form, "frmEditTemplate_FormClosing", form, closing);
        Assert.True(closing.Cancel);
        Assert.Equal("Draft", Editor.Text);
    }

    [Fact]
    public void SaveAs_OntoAnExistingTemplateName_AsksFirst_AndClosingTheQuestionKeepsTheOldFile()
    {
        File.WriteAllText(Template("Clash.sms"), "old");
        Editor.Text = "new";
        // Mono's dialog asks Yes/No but goes back only on Cancel (the box closed).
        run.FileName(Template("Clash.sms")).Answer(DialogResult.Cancel).FileName(null);

        // The first dialog picks the existing name, the overwrite question is cancelled, and the
        // second dialog returns no name. The old file stays as it was and SavedTemplate stays
        // empty.
        FormDriver.Click(form, "tsBtnSaveAs_Click");

        Assert.Equal("old", File.ReadAllText(Template("Clash.sms")));
        Assert.Contains("Clash.sms", run.Shown[0]);
        Assert.Equal("", form.SavedTemplate);
    }
}
