using System; using System.IO; using System.Linq; using System.Windows.Forms; using Xunit;
namespace ExamStart.Tests {
public class ProbeTmp {
  [Fact] public void P() {
    var t = new TakeTests();
    var m = typeof(TakeTests).GetMethod("Deploy", System.Reflection.BindingFlags.NonPublic|System.Reflection.BindingFlags.Instance);
    var server = (ServerExam.ServerShell)typeof(TakeTests).GetField("server", System.Reflection.BindingFlags.NonPublic|System.Reflection.BindingFlags.Instance).GetValue(t);
    var taker = (Form)m.Invoke(t, new object[]{ Exams.Seed(server, "A", "t", -1, Exams.Choice) });
    Gui.Do(() => taker.Dispose());
    string log = "";
    var shell0 = ClientExam.ClientShell.getCurClientShell();
    log += "first srv port=" + server.m_FileSvr.Port + " listening=" + server.m_FileSvr.Listening;
    var fr = typeof(ExamData.AbstractShell).GetField("FileReceived", System.Reflection.BindingFlags.NonPublic|System.Reflection.BindingFlags.Instance);
    var th = new System.Threading.Thread(() => { for (int i = 0; i < 12; i++) { System.Threading.Thread.Sleep(1000); lock(fr) log += "\n t" + i + " recv=" + fr.GetValue(shell0) + " conn=" + shell0.m_fileClient?.IsConnected + " srvport=" + server.m_FileSvr?.Port + " listening=" + server.m_FileSvr?.Listening; } });
    th.Start();
    try { m.Invoke(t, new object[]{ Exams.Seed(server, "B", "t", -1, Exams.Choice) }); log += "second ok"; }
    catch (Exception ex) { log += "second failed " + ex.InnerException?.Message; }
    th.Join();
    var bf = System.Reflection.BindingFlags.NonPublic|System.Reflection.BindingFlags.Instance;
    var sh = ClientExam.ClientShell.getCurClientShell();
    var st = (clientstores.ClientExamMassStore)typeof(ClientExam.ClientShell).GetField("examTakerStore", bf).GetValue(sh);
    log += "\nexamIDToStart=" + typeof(ClientExam.ClientShell).GetField("examIDToStart", bf).GetValue(sh);
    try { log += " keys=" + string.Join(",", (uint[])typeof(clientstores.ClientExamMassStore).GetMethod("getExamKeys", bf).Invoke(st, null)); log += " exam1=" + st.getExam(1)?.Name; } catch (Exception ex) { log += " ex=" + ex; }
    log += " taker=" + typeof(ClientExam.ClientShell).GetField("takerClient", bf).GetValue(sh);
    string dat = examdata.StaticValues.FileRecvPath + "exam.dat";
    log += "\ndat " + File.Exists(dat) + " " + File.GetLastWriteTime(dat).ToString("HH:mm:ss.fff") + " now " + DateTime.Now.ToString("HH:mm:ss.fff");
    var shell = ClientExam.ClientShell.getCurClientShell();
    log += "\nclient connected=" + shell.m_fileClient?.IsConnected;
    log += "\nforms=" + string.Join(",", Gui.Get(() => Application.OpenForms.Cast<Form>().Select(f => f.GetType().Name + ":" + f.Visible).ToArray()));
    log += "\nfiles=" + string.Join(",", Directory.GetFiles(examdata.StaticValues.FileRecvPath));
    File.WriteAllText("/tmp/es-probe.txt", log);
    t.Dispose();
  }
}}
