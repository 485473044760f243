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
    }
}
