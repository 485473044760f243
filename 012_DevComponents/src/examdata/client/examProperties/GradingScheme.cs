using System;
using System.Xml;
using System.Collections.Generic;
using System.Threading;
using stores;

namespace examdata.client.examProperties
{
    /// <summary>
    /// Grades are mark ranges that, once valid, cover 0 to 100 with no gaps or overlaps.
    /// </summary>
    [Serializable()]
    public class GradingScheme : utils.ITaltetraSerializer
    {
        public const string XML_ClassTag = "GradingScheme";
        public const string XML_NameTag = "Name";

        public String Name { get; set; }

        private IExamMassStore massStore;
        private uint myID;
        public List<Grade> Grades = new List<Grade>();

        /// <summary>
        /// make a grading scheme with an existing ID.
        /// This is used used when unserialising or processing the CLIENT_Creation message.
        /// </summary>
        public GradingScheme(uint ID, IExamMassStore p_massStore)
        {
            myID = ID;
            massStore = p_massStore;
        }

        /// <summary>
        /// This constructor is used when unserialising xml to list
        /// <see cref="PopulateFromXmlSerializer"/>
        /// </summary>
        public GradingScheme(IExamMassStore p_massStore, XmlReader reader)
        {
            this.massStore = p_massStore;
            PopulateFromXmlSerializer(reader);
        }

        //Item Management items.
        public uint GetID()
        {
            return myID;
        }

        /// <summary>
        /// Used by the server code to translate client exam IDs.
        /// 
        /// There may be another way of doing it using an enumerated list in the message??
        /// </summary>
        public void SetID(uint val)
        {
            myID = val;
        }


        private bool ItemChanged = false;
        public bool changed
        {
            get { return this.ItemChanged; }
        }

        public void updateMeInStore()
        {
            ItemChanged = true;
        }

        /// <summary>
        /// Updates the item in store. IF the object has changed in store (see bool changed)
        /// IN: the event handler which will get an Event in case the object has finished being updated.
        /// </summary>
        public void UpdateGradeInStoreUIThreadSafe(EventHandler eventHandler)
        {
            if (ItemChanged && massStore != null) //check if it's changed.
            {
                //we need to update the store.
                object[] paramObj = { myID, eventHandler };
                WaitCallback massStoreUpdateCallback;
                massStoreUpdateCallback = new WaitCallback(massStoreUpdateThread);

                ThreadPool.QueueUserWorkItem(massStoreUpdateCallback, paramObj);
            }
        }

        private void massStoreUpdateThread(object obj)
        {
            if (obj is object[])
            {
                object[] objarray = (object[])obj;
                uint id;
                if (objarray[0] is uint)
                {
                    id = (uint)objarray[0];
                    massStore.updateGrade(id, this);
                }
                //here we update the lists code
                ItemChanged = false;

                EventHandler eventHandler;

                eventHandler = objarray[1] as EventHandler;
                if (eventHandler != null)
                {
                    eventHandler.Invoke(this, new EventArgs());
                }
            }
        }

        /// <summary>
        /// Returns the first grade in list order that covers the mark, or null when none does.
        /// </summary>
        private Grade getGradeObj(int mark)
        {
            foreach (Grade _aGrade in Grades)
            {
                if (_aGrade.IsWithinGrade(mark))
                {
                    return _aGrade;
                }
            }
            return null;
        }

        public String getGradeString(int mark)
        {
            Grade grade = getGradeObj(mark);
            if (grade != null)
            {
                return grade.GradeName;
            }
            else
            {
                return null;
            }
        }

        public void RemoveGrade(int mark)
        {
            // When no grade covers the mark, null is passed to Remove and the list is left
            // unchanged.
            Grades.Remove(getGradeObj(mark));
        }

        public bool AddGrade(int marklow, int markhigh, String gradeName)
        {
            // A scheme already valid covers 0 to 100 completely, so nothing more may be added.
            if (Validate())
            {
                return false;
            }

            if (Grades.Count == 0)
            {
                Grades.Add(new Grade(gradeName, marklow, markhigh));
                return true;
            }
            int maxmark = 0;
            foreach (Grade _aGrade in Grades)
            {
                maxmark = _aGrade.markHigh;

                // The first grade whose high mark is at or above the new low mark decides: the new
                // range is added only if it ends before that grade starts.
                if (marklow <= _aGrade.markHigh) //could be two marks the same!!
                {
                    if (markhigh < _aGrade.markLow)
                    {
                        Grades.Add(new Grade(gradeName, marklow, markhigh));
                        return true;
                    }
                    //can't add a 50-52 after a 44-50 already in there!
                    //if we were to add the 50-52 we'd get get two 50 in there making
                    //questionable decisions between the two. cull first entry! 
                    return false;
                }
            }
            // maxmark is the high mark of the last grade in list order. When the grade is
            // added here, true is returned.
            if (marklow > maxmark && marklow < 100)
            {
                Grades.Add(new Grade(gradeName, marklow, markhigh));
                return true;
            }
            return false;
        }

        /// <summary>
        /// Validate the grading system checks:
        /// sequential grades (EASY SIMPLE! does the sum of all grades
        /// add up to 0-100! simple!)
        /// </summary>
        public bool Validate()
        {
            if (Grades == null)
            {
                //no grades.
                return false;
            }
            //first sort the list again. then...
            Grades.Sort();

            int curLow = 0;
            foreach (Grade grade in Grades)
            {
                //easy peesey... just make sure the two marks are the
                //same as last marks highmark
                if (grade.markLow == curLow)
                {
                    // Each range must start one above the last one's end: 0-49 then 50-100 passes,
                    // 0-49 then 51-100 fails.
                    curLow = grade.markHigh + 1;
                }
                else //non sequential grades.
                {
                    return false;
                }
            }

            // True only when the ranges start at 0 and reach at least 100; an empty list leaves
            // curLow at 0 and fails.
            if (curLow > 100)
            {
                return true;
            }
            return false;
        }

        //
        //XLM SERIALIZATION CODE BELOW THIS LINE!
        //

        /// <summary>
        /// assumes the state of the writer when it's passed in.
        /// and leaves it so it can be directly called nexct. 
        /// </summary>
        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_NameTag, Name);
            writer.WriteAttributeString(ExamDetail.XML_IDTag, this.myID.ToString());
            if (Grades != null)
            {
                foreach (Grade _grade in Grades)    //iterate grades list writing each grade.
                {
                    _grade.XmlSerialize(writer);    //doesnt assume anything - final "/>"
                }
            }
            writer.WriteEndElement();
        }

        /// <summary>
        /// Assumes that the reader is not currently attached to any
        /// </summary>
        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Grade children are each handed their own subtree, so reading one grade does not
            // consume its siblings.
            while (reader.Read())
            {
                string name = reader.Name;
                switch (name)
                {
                    case XML_ClassTag:
                        //there was a node now we need to read my attributes!
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                string attName = reader.Name;
                                switch (attName)
                                {
                                    case XML_NameTag:
                                        Name = reader.Value;
                                        break;
                                    case ExamDetail.XML_IDTag:
                                        this.myID = uint.Parse(reader.Value);
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                    case Grade.XML_ClassTag:
                        Grade aGrade = new Grade();
                        aGrade.PopulateFromXmlSerializer(reader.ReadSubtree());
                        this.Grades.Add(aGrade);
                        break;
                }
            }
        }
    }
}
