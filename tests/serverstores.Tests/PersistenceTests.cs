using System.IO;
using examdata;
using Xunit;

namespace serverstores.Tests
{
    /// <summary>The store persists in its folder.</summary>
    public class PersistenceTests : StoreTest
    {
        string Store { get { return Dir + "store" + Path.DirectorySeparatorChar; } }

        [Fact]
        public void ChangesWaitForTheSaveTimerOrForceSaveAndReload()
        {
            Cmd("AddExam");
            // The save timer holds the write back for 30 s; ForceSave writes now.
            Assert.False(File.Exists(StaticValues.MassStoreFile));
            Shell.ForceSave();
            Assert.True(File.Exists(Store + "ServerExamMassStore.IES"));
            Cmd("AddExam");
            Shell.ForceSave();
            // The file before this save is kept as the backup copy.
            Assert.DoesNotContain("myID=\"1\"", File.ReadAllText(Store + "ServerExamMassStoreCopy.IES"));

            serverstores.ServerExamMassStore.resetMassStore();
            Assert.Equal(2, Decode(Cmd("GetExamSum")).Split('\u001E').Length);
            Assert.Equal("2", Cmd("AddExam"));
        }

        [Fact]
        public void ACorruptStoreIsSetAsideWithItsStampAndAnEmptyOneStarts()
        {
            Directory.CreateDirectory(Store);
            File.WriteAllText(StaticValues.MassStoreFile, "<ExamMassStore><ExamsList><Exam");
            Assert.Equal("", Cmd("GetExamSum"));
            string[] backups = Directory.GetFiles(Store, "ServerExamMassStoreBackup??????????????.IES");
            Assert.Single(backups);
            Assert.Equal("<ExamMassStore><ExamsList><Exam", File.ReadAllText(backups[0]));
        }

        [Fact]
        public void ChangeStoreLocationMovesTheStoreOrKeepsTheOldOne()
        {
            Cmd("AddExam");
            string moved = Dir + "moved";
            Assert.True(Shell.ChangeStoreLocation(moved));
            Assert.True(File.Exists(Store + "ServerExamMassStore.IES"));
            Assert.Equal(Path.Combine(moved, "ServerExamMassStore.IES"), StaticValues.MassStoreFile);
            serverstores.ServerExamMassStore.resetMassStore();
            File.Delete(Store + "ServerExamMassStore.IES");
            Assert.StartsWith("0©", Decode(Cmd("GetExamSum")));

            // A folder that can't be made leaves the store where it was.
            File.WriteAllText(Dir + "blocker", "");
            Assert.False(Shell.ChangeStoreLocation(Dir + "blocker" + Path.DirectorySeparatorChar + "sub"));
            Assert.Equal(Path.Combine(moved, "ServerExamMassStore.IES"), StaticValues.MassStoreFile);
            Assert.StartsWith("0©", Decode(Cmd("GetExamSum")));
        }
    }
}
