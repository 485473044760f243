using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using Xunit;
using V = examdata.client.examProperties.ValidateResult;

namespace serverstores.Tests
{
    /// <summary>Each answer type's validation and marking, and the attachment packing.</summary>
    public class RulesTests : StoreTest
    {
        static V Validate(AnswerDetail answer, string text = "Question")
        {
            return new Question(0, null) { questionDetail = new QuestionDetail(null, text, null), answerDetail = answer }.Validate();
        }

        /// <summary>Marks afresh: mark() keeps its first result until setMark(-1).</summary>
        static int Remark(AnswerDetail answer)
        {
            answer.setMark(-1);
            return answer.mark();
        }

        [Fact]
        public void ChoiceAnswersNeedTwoOptionsAndACorrectOneAndMarkWhatIsPicked()
        {
            var mc = new MultiChoice(null);
            mc.addAnswer(new Item(null, "a"), 0, false);
            Assert.Equal(V.MissingAnAnswer, Validate(mc));
            mc.addAnswer(new Item(null, "b"), 1, false);
            Assert.Equal(V.MissingCorrectAnswer, Validate(mc));
            Assert.Equal(V.MissingQuestionText, Validate(mc, ""));
            mc.MarkLater = true;
            Assert.Equal(V.Good, Validate(mc));
            Assert.Equal(-2, mc.mark());

            Func<int, int[], int[], int> mark = (perItem, correct, picked) =>
            {
                var m = new MultiChoice(null) { MarksPerItem = perItem };
                for (int i = 0; i < 3; i++) m.addAnswer(new Item(null, "o" + i), i, Array.IndexOf(correct, i) >= 0);
                foreach (int p in picked) m.addUserAnswer(p);
                return Remark(m);
            };
            Assert.Equal(-1, mark(0, new[] { 0 }, new int[0]));
            Assert.Equal(1, mark(0, new[] { 0, 2 }, new[] { 2, 0 }));
            Assert.Equal(0, mark(0, new[] { 0, 2 }, new[] { 0 }));
            Assert.Equal(3, mark(3, new[] { 0, 2 }, new[] { 0 }));
            Assert.Equal(-2, mark(0, new[] { 0 }, new[] { 0, 1 }));
            // Moving an option moves the user's pick with it.
            var moved = new MultiChoice(null);
            for (int i = 0; i < 3; i++) moved.addAnswer(new Item(null, "o" + i), i, i == 0);
            moved.addUserAnswer(0);
            moved.swapAnswers(0, 2);
            Assert.Equal(1, Remark(moved));

            // HotSpot: each region needs three points; a picked region marks as a choice.
            var hs = new HotSpot(null);
            hs.addAnswer(new ItemArea(null), 0, true);
            Assert.Equal(V.MissingAnAnswer, Validate(hs));
            hs = new HotSpot(null);
            hs.addAnswer(new ItemArea(null, new[] { new PointF(0, 0), new PointF(9, 0), new PointF(0, 9) }, Color.Red, "", uint.MaxValue), 0, true);
            Assert.Equal(V.Good, Validate(hs));
            hs.addUserAnswer(0);
            Assert.Equal(1, Remark(hs));
        }

        [Fact]
        public void EssayMarksWholeKeywords()
        {
            var essay = new Essay(null);
            Assert.Equal(V.MissingCorrectAnswer, Validate(essay));
            essay.addCorrectAnswer("red");
            essay.addCorrectAnswer("blue");
            Assert.Equal(V.Good, Validate(essay));
            Func<string, bool, int, int> mark = (text, ignoreCase, perItem) =>
            {
                essay.MarksPerItem = perItem;
                essay.UserText = text;
                essay.IgnoreCaseInKeywords = ignoreCase;
                return Remark(essay);
            };
            Assert.Equal(1, mark("Red and blue", true, 0));
            Assert.Equal(0, mark("Red and blue", false, 0));
            Assert.Equal(2, mark("blue sky", true, 2));
        }

        [Fact]
        public void DropDownOrderRankAndMatchMarkEachPlace()
        {
            var dd = new DropDown(null);
            Assert.Equal(V.MissingAnAnswer, Validate(dd));
            dd.addListCombo(new List<string> { "cat", "dog" });
            dd.addListCombo(new List<string> { "sat", "ran" });
            Assert.Equal(V.Good, Validate(dd));
            dd.setCorrectAnswer(1, 1);
            Assert.Equal(-1, Remark(dd));
            dd.setUserAnswer(0, 0);
            dd.setUserAnswer(0, 1);
            Assert.Equal(0, Remark(dd));
            dd.MarksPerItem = 5;
            Assert.Equal(5, Remark(dd));

            var rank = new OrderRank(null);
            rank.addAnswer(new Item(null, "1st"));
            Assert.Equal(V.MissingAnAnswer, Validate(rank));
            rank.addAnswer(new Item(null, "2nd"));
            rank.addAnswer(new Item(null, "3rd"));
            Assert.Equal(V.MissingCorrectAnswer, Validate(rank));
            rank.setCorrArray(new[] { 0, 1, 2 });
            Assert.Equal(V.Good, Validate(rank));
            rank.setUserArray(new[] { 0, 2, 1 });
            Assert.Equal(0, Remark(rank));
            rank.setUserArray(new[] { 0, 2 });
            Assert.Equal(-2, Remark(rank));

            var match = new Match(null) { MarksPerItem = 2 };
            match.addAnswer(new ItemLocation(null, Point.Empty, new Size(5, 5), "x", uint.MaxValue), 0);
            Assert.Equal(V.MissingAnAnswer, Validate(match));
            match.addAnswer(new ItemLocation(null, Point.Empty, new Size(5, 5), "y", uint.MaxValue), 1);
            Assert.Equal(V.MissingCorrectAnswer, Validate(match));
            match.addCorrectAnswer(0, 1);
            Assert.Equal(V.Good, Validate(match));
            match.addUserAnswer(0, 1);
            Assert.Equal(2, Remark(match));
        }

        [Fact]
        public void DragDropMarksItemsDroppedOnTheirPlaces()
        {
            Func<string, int, ItemLocation> at = (text, x) => new ItemLocation(null, new Point(x, 0), new Size(10, 10), text, uint.MaxValue);
            var dd = new DragDrop(null);
            dd.addAnswer(at("sun", 0), 0);
            Assert.Equal(V.MissingAnAnswer, Validate(dd));
            dd.addUserAnswer(at("", 50));
            Assert.Equal(V.MissingCorrectAnswer, Validate(dd));
            dd.addCorrectAnswer(at("sun", 50));
            Assert.Equal(V.Good, Validate(dd));
            dd.ClearUserAnswers();
            Assert.Equal(-1, Remark(dd));
            dd.addUserAnswer(at("sun", 50));
            Assert.Equal(1, Remark(dd));
            dd.ClearUserAnswers();
            dd.addUserAnswer(at("moon", 50));
            Assert.Equal(-2, Remark(dd));
        }

        [Fact]
        public void ColourPicAndAttachmentAreMarkedByHand()
        {
            var pic = new ColourPic(null) { PaletteObj = new PaletteConfig() };
            pic.PaletteObj.AddColor(Color.Red);
            Assert.Equal(V.MissingAnAnswer, Validate(pic));
            pic.PaletteObj.AddColor(Color.Blue);
            Assert.Equal(V.Good, Validate(pic));
            Assert.Equal(-2, Remark(pic));

            var att = new Attachment(null);
            Assert.Equal(V.Good, Validate(att));
            Assert.Equal(-1, Remark(att));
            att.comment = "see my file";
            Assert.Equal(-2, Remark(att));
            // The answer's colours come back with the saved question.
            att.BackColor = Color.Navy;
            att.ForeColor = Color.Gold;
            var loaded = new Attachment(null);
            utils.SerializeHelper.populateFromXML(utils.SerializeHelper.generateXMLStr(att), loaded);
            Assert.Equal(new[] { Color.Navy.ToArgb(), Color.Gold.ToArgb() }, new[] { loaded.BackColor.ToArgb(), loaded.ForeColor.ToArgb() });
        }

        [Fact]
        public void AttachmentsPackIntoExamDatAndTheirStoreFiles()
        {
            var item = new AttachmentItem(3) { FileName = "pic.png", AttachType = AttachmentType.IMAGE, size = new Size(8, 6), rawFile = Png(8, 6) };
            AttachmentItem back = AttachmentItem.CreateFromByteArray(item.GetByteArray());
            Assert.Equal(item.ToString(), back.ToString());
            Assert.Equal(item.rawFile, back.rawFile);

            // exam.dat: the count and a zero byte, every header, then every file's bytes.
            Cmd("AddFile", uint.MaxValue, "t", "127.0.0.1", new Peer().Serve(Dir + "client", "t", new byte[] { 5, 6, 7, 8 }), "a.bin", (int)AttachmentType.FILE, "0,0");
            var files = (ServerFileStore)ServerExamMassStore.getServerExamMassStore().getFileStore();
            files.createBinaryFileFromAttachments(new List<uint> { 0 }, Dir + "exam.dat");
            byte[] dat = File.ReadAllBytes(Dir + "exam.dat");
            byte[] header = files.getFileByID(0).getHeaderAsByteArray();
            Assert.Equal(new byte[] { 1, 0, 0, 0, 0 }.Concat(header).Concat(new byte[] { 5, 6, 7, 8, 0 }), dat);

            // An id that the store never issued: the caller hears of it, and no part-written file is left.
            Assert.ThrowsAny<Exception>(() => files.createBinaryFileFromAttachments(new List<uint> { 0, 9 }, Dir + "bad.dat"));
            Assert.False(File.Exists(Dir + "bad.dat"));
        }

        [Fact]
        public void ExamDatWrittenOutOfIdOrderLoadsEachFileIntoItsOwnItem()
        {
            Cmd("AddFile", uint.MaxValue, "t", "127.0.0.1", new Peer().Serve(Dir + "client", "t", new byte[] { 5, 6, 7, 8 }), "a.bin", (int)AttachmentType.FILE, "0,0");
            Cmd("AddFile", uint.MaxValue, "u", "127.0.0.1", new Peer().Serve(Dir + "client", "u", new byte[] { 9, 9 }), "b.bin", (int)AttachmentType.FILE, "0,0");
            var files = (ServerFileStore)ServerExamMassStore.getServerExamMassStore().getFileStore();
            string dat = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "TaltetraDownloads", "swap.dat");
            bool made = !Directory.Exists(Path.GetDirectoryName(dat));
            files.createBinaryFileFromAttachments(new List<uint> { 1, 0 }, dat);
            try { files.PopulateFromBinFile("swap.dat"); }
            finally { File.Delete(dat); if (made) Directory.Delete(Path.GetDirectoryName(dat)); }
            Assert.Equal(new byte[] { 5, 6, 7, 8 }, files.getFileByID(0).rawFile);
            Assert.Equal(new byte[] { 9, 9 }, files.getFileByID(1).rawFile);
        }
    }
}
