using System;
using System.Collections.Generic;

namespace HDA
{
    public class DemoRepository
    {
        // This is the private list that stores all the demos while they are being registered.
        private List<Demo> mDemos;
        
        // The constructor initializes that list
        public DemoRepository()
        {
            // Demos are kept in insertion order and duplicates are not rejected.
            mDemos = new List<Demo>();
        }

        // This allows you to add a demo to the repository.
        public void AddDemo(Type demo, string name, string category)
        {
            Demo d = new Demo(demo, name, category);
            mDemos.Add(d);
        }

        // This allows us to get all the demos in the order they were added
        // GetAllDemos is used in the instantiation of the AllDemosViewModel.
        public IEnumerable<Demo> GetAllDemos()
        {
            // This returns the live list, not a copy, so demos added later still appear here.
            return mDemos;
        }
    }
}
