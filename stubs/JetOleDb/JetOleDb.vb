' Stand-in for the Jet OLE DB provider (System.Data.OleDb): being written.
