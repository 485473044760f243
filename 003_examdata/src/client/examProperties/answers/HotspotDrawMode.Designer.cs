namespace examdata.client.examProperties.answers {
    
    
    /// <summary>
    /// Enumeration HotspotDrawMode
    /// </summary>
    public enum HotspotDrawMode {
        
        /// <summary>
        /// Value None
        /// </summary>
        None = 0,
        
        /// <summary>
        /// Value OutLine
        /// </summary>
        OutLine = 1,
        
        /// <summary>
        /// Value Filled
        /// </summary>
        Filled = 2,
        
        /// <summary>
        /// The point mode (None): students click points, which are kept with the answer.
        /// </summary>
        MULTI = None,
        
        /// <summary>
        /// Values OutlinePath and FillPath, the names the hotspot control uses for OutLine and Filled
        /// </summary>
        OutlinePath = OutLine, FillPath = Filled,
    }
}
