Imports System.Data.OleDb
Imports Brarozo.App.Conversion.ExceptionHandler

''' <summary>
''' Provides the Starting point for extension classes.  It should be inherited from and just may
''' if you wish be worth overriding the ProcessData, like below where it is overriden in the Select class
''' </summary>
Public Interface IActionBase

    ''' <summary>
    ''' The Create SQL method is used when creating the basic statements that can
    ''' variable depending on the inheritance classes required information.
    ''' </summary>
    ''' <remarks>SQL statements are specialised in the inheritance class</remarks>
    Sub CreateSQL()
    ''' <summary>
    ''' The ProcessData method can be overridden if the method needs to be 
    ''' specialised.
    ''' </summary>
    ''' <remarks>This method is not normally overriden, except in special 
    ''' circumstances.</remarks>
    Sub ProcessData()
    ''' <summary>
    ''' Executes SQL statement found in CreateSQL() method.
    ''' </summary>
    Sub ExecuteSQL()
    ''' <summary>
    ''' Property linked to the TransactionProcessor allowing the actions class to obtain 
    ''' all the information that is required to carry out the task of the class.
    ''' </summary>
    ''' <value>A reference to the DataSQL is stored for usage within the 
    ''' TransactionProcessor class.</value>
    ''' <returns>A reference to the DataSQL is returned for usage within the Actions
    ''' hierarchy</returns>
    ''' <remarks>DataSQL stores everything that is required to process the information
    ''' for a singular SQL statement.</remarks>
    Property DataSQL() As DataSQL
    ''' <summary>
    ''' Property which will be propagated into the system for future functionality.
    ''' </summary>
    ''' <value>The company code is linked through from the PASS.INI file.</value>
    ''' <returns>Returns the company code from the PASS.INI file.</returns>
    ''' <remarks>This property is to be used if the two databases go outside the
    ''' DataLocation and this code for these paths will come from the IPPPASS.INI</remarks>
    Property Company() As String
    ''' <summary>
    ''' This relates to a setting whhich will link the PMSystem database to 
    ''' another location outside the current DataLocation setting.
    ''' </summary>
    ''' <value>a PMDB location</value>
    ''' <returns>Returns the location in the form of 'c:\' which is taken from the 
    ''' IPPPASS.INI file with a link specified from the main system.</returns>
    ''' <remarks>This property will be used when the Centralised Data option is utilised.
    ''' There is a feature set for this but is not yet implemented, it will be
    ''' brought to fruition in possibly the next deployment.</remarks>
    Property PMDBLocation() As String
    ''' <summary>
    ''' This relates to a setting whhich will link the PMSystem database to 
    ''' another location outside the current DataLocation setting.
    ''' </summary>
    ''' <value>an IPPDB Location</value>
    ''' <returns>Returns the location in the form of ' c:\' which is taken from the 
    ''' IPPPASS.INI file with a link specified from the main system.</returns>
    ''' <remarks>This property will be used when the Centralised Data option is utilised.
    ''' There is a feature set for this but is not yet implemented, it will be
    ''' brought to fruition in possibly the next deployment.</remarks>
    Property IPPDBLocation() As String
    ''' <summary>
    ''' This relates to whether the ActionBase class has encountered an error
    ''' and requiring the processing to be stopped for that single SQL statement as 
    ''' an error Type status is returned.
    ''' </summary>
    ''' <value>Yes will halt that and just singular SQL batch of statements, regardless of it being too continued or
    ''' exited because of an error.</value>
    ''' <returns>Yes will halt that and just singular SQL batch of statements, regardless of it being too continued or
    ''' exited because of an error.</returns>
    ''' <remarks>Error handling within the ActionsBase classes and the operating classes
    ''' will create an exception which will be trapped in a Try/Catch Finally block
    ''' on a per singular actions basis, any SQL errors then will not stop the conversion.</remarks>
    Property InError() As Boolean
    ''' <summary>
    ''' Related to the ErrorDesc dataProperty in the DataSQL class
    ''' </summary>
    ''' <value>It's utilised if needed to put the error message into the XML file.</value>
    ''' <returns>Returns an error message which is stored in the XML output file.</returns>
    ''' <remarks>This error description will be outputted into the XML file for the conversion if it
    ''' is found.</remarks>
    Property ErrorDesc() As String
    ''' <summary>
    ''' Retrieves the type and purpose of this class, i.e. name or action it performs.
    ''' </summary>
    ''' <value>Contains the type of data it should perform.  This value would have to be
    ''' amended depending on the class.</value>
    ''' <returns>Returns the type of class and purpose it fulfils.  It's primary function is
    ''' for the oputout into the conversion log and any output that may be needed in the future.</returns>
    ''' <remarks>The name of the class is return here so it's a propogation of the class name.
    ''' This is a nice feature when reporting information backout to the log.  It's not essential
    ''' per se, but it's a little nicety.</remarks>
    ReadOnly Property ActionType() As String
    ''' <summary>
    ''' Delivers information to the output file which comes int the log.xml file.
    ''' </summary>
    ''' <value>The number of records affected.</value>
    ''' <returns>Returns the number of records that has been affected.</returns>
    ''' <remarks>This is normally populated as a one, but should a returned rowcount figure
    ''' be output then it should have the amended records count.  This is updated within the
    ''' InsertData class at the moemnt.</remarks>
    ReadOnly Property RecordsAffected() As Integer 'number of recorded affected
End Interface
