using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Xunit;
using clientstores;
public class Probe {
  static object F(object o, string n) { return o.GetType().GetField(n, BindingFlags.NonPublic|BindingFlags.Instance|BindingFlags.Public).GetValue(o); }
  static void Pump() { for (int i = 0; i < 30; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(20); } }
  [Fact] public void P() {
    string log = "";
    Form parent = new Form(); var h = parent.Handle;
    var w = new ClientExam.ExamWizardWindow(parent, null, true);
    w.Show(); Pump();
    var sel = F(w, "ctrlSelectTask");
    log += "task=" + (sel != null);
    ((Control)F(sel, "btnEditExam")).GetType().GetMethod("PerformClick").Invoke(F(sel, "btnEditExam"), null); Pump();
    var qs = F(w, "ctrlSelector"); log += " selector=" + (qs != null);
    string dir = Path.Combine(Path.GetTempPath(), "probe" + Guid.NewGuid().ToString("N")); Directory.CreateDirectory(dir);
    var store = ClientExamMassStore.newClientExamMassStore(true); store.StorePath = Path.Combine(dir, "s.IES"); store.SaveAllResources();
    qs.GetType().GetMethod("LoadStore", BindingFlags.NonPublic|BindingFlags.Instance).Invoke(qs, new object[]{store}); Pump();
    ((Button)F(qs, "btnNewExam")).PerformClick(); Pump();
    log += " state=" + F(w, "state");
    var pnl = F(w, "pnlExamProperties"); log += " examPanel=" + (pnl != null);
    var ev = pnl.GetType().GetField("evFinish", BindingFlags.NonPublic|BindingFlags.Instance);
    log += " evFinishField=" + (ev != null);
    Assert.True(false, log);
  }
}
