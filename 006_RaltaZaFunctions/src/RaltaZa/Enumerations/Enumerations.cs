namespace RaltaZa.Enumerations
{
    /// <summary>
    /// Enumeration for type of Electronic Patient Record system
    /// </summary>
    public enum EPRtypes
    {
        Winmed2 = 1,             /* Consultant EPR Winmed2 (Winmedia as) */
        Infodoc = 2,             /* General Practicioners EPR */
        SystemX = 3,             /* General Practicioners EPR */
        Vision = 4,
        WinMed3 = 5,
        Opus = 6                /* Sykehus EPR */
    }

    /// <summary>
    /// Enumeration used as output switch for functions.
    /// IntervalCase enumeration method used for checking the interval limits 
    /// by the function NumericFieldValueGreaterLessInterval. 
    /// In cases of return type words {interval, moreThanMinVal, lessThanMaxval} 
    /// are issued in accordance with full, half, full negated interval checking. 
    /// NB! The logic is not 1:1, may cause trouble!
    /// </summary>
    public enum IntervalCase
    {
        None = 0,
        MoreThanMinValue = 1,
        LessThanMaxValue = 2,
        Interval = 4
    }

    /// <summary>
    /// This enumeration defines natively supported databases which one can connect
    /// through the statistics framework.
    /// </summary>
    public enum OleDBProvider
    {
        VSFOXPRO,
        INTERBASE,
        ACCESS,
        ORACLE
    }

    /// <summary>
    /// This enumeration defines ODBC connections which one can connect 
    /// through the framework.
    /// </summary>
    public enum OdbcProvider
    {
        ORACLE = 1
    }

    /// <summary>
    /// Enumeration used to destinguish between various visit types.
    /// </summary>
    public enum VisitTypes
    {
        GroupConsultation = 825,
        ConsultationNonPlanned = 150,
        ConsultationPlanned = 149,
        HomeCallNonPlanned = 154,
        HomeCallPlanned = 153,
        IndirectContact = 152,
        OtherContact = 591,
        PhoneCall = 151
    }

}
