Namespace Structures

    ''' <summary>
    ''' The base interface that all structure elements implement.
    ''' </summary>
    Public Interface IStructureElementLayer
        Inherits INodeConnectionLayer

        ''' <summary>
        ''' <para>Given the <paramref name="fid"/> of a StructureElement feature, returns the StructureIndex feature index that 
        ''' corresponds to that feature's line of nodes.  Returns -1 if the structure could not be found.</para>
        ''' 
        ''' <para>For weirs, fid is the index into RasMap's XsLayer, and the return value is into RasMap's WeirStationsLayer</para>
        ''' </summary>
        Function TryGetStructureIndex(fid As Integer) As Integer

        ''' <summary>
        ''' Returns the IStructureLayer that this structure element layer is associated with, if any.
        ''' </summary>
        Function GetAssociatedStructureLayer() As IStructureLayer

    End Interface

    ''' <summary>
    ''' <para>Defines the interface of RasMap's XsLayer.</para>
    ''' 
    ''' <para>The following methods are specific to editing, and are not in RasMap:</para>
    ''' <para>AddNewElement</para>
    ''' </summary>
    Public Interface IStructurePolylineLayer
        Inherits IStructureElementLayer

        ''' <summary>
        ''' Adds a new cross section associated with the structure at the given index to the XsLayer.
        ''' </summary>
        ''' <remark>
        ''' This method is not present in RasMap.
        ''' </remark>
        Function AddNewElement(parentIndex As Integer, Optional elementName As String = "") As Integer

        ''' <summary>
        ''' Returns the weir width associated with the weir at the given feature index
        ''' </summary>
        Function GetWidth(fID As Integer) As Single

        ''' <summary>
        ''' Returns True if this element should be used to process geospatially-based hydraulic connectivity.
        ''' </summary>
        Function ShouldProcessGeospatialHwTwConnectivity(fID As Integer) As Boolean

    End Interface

    ''' <summary>
    ''' An opening is a structure polyline that also belongs to a group in IGroupLayer.
    ''' TryGetGroupIndex returns -1 when no group is found, so check for that before indexing into
    ''' the group layer. When a group is deleted, call UpdateAssociations with the old and new group
    ''' FIDs so that no opening still refers to the removed group. IGroupLayer.UpdateAssociations
    ''' does the same one level up, moving groups from one parent structure to another. SetGroup,
    ''' GetAssociatedGroupLayer and UpdateAssociations belong to the editing side only.
    ''' </summary>
    Public Interface IOpeningLayer
        Inherits IStructurePolylineLayer

        ''' <summary>
        ''' Adds/changes the relationsip between the given Opening feature index and the given Group feature index.
        ''' </summary>
        ''' <remarks>
        ''' This method is not present in RasMap.
        ''' </remarks>
        Sub SetGroup(fid As Integer, groupFid As Integer)

        ''' <summary>
        ''' Tries to return the index of the group this opening is associated with.  Returns -1 on failure.
        ''' </summary>
        Function TryGetGroupIndex(fid As Integer) As Integer

        ''' <summary>
        ''' Returns the associated Group Layer.
        ''' </summary>
        ''' <remarks>
        ''' This method is not present in RasMap.
        ''' </remarks>
        Function GetAssociatedGroupLayer() As IGroupLayer

        ''' <summary>
        ''' Updates associations between groups and openings, used when a group is deleted and the openings are 
        ''' reassigned to a different group.
        ''' </summary>
        ''' <remarks>
        ''' This method is not present in RasMap.
        ''' </remarks>
        Sub UpdateAssociations(fromGroupFID As Integer, toGroupFID As Integer)

    End Interface

    ''' <summary>
    ''' <para>Defines the interface of RasMap's Group Layer.</para>
    ''' 
    ''' <para>The following methods are specific to editing, and are not in RasMap:</para>
    ''' <para>AddNewGroup, UpdateAssociations, SetActualStructureIndex</para>
    ''' </summary>
    Public Interface IGroupLayer
        Inherits IStructureElementLayer

        ''' <summary>
        ''' Returns the weir width associated with the weir at the given feature index
        ''' </summary>
        Function GetWidth(fID As Integer) As Single

        ''' <summary>
        ''' Sets the groups width for the given group feature index
        ''' </summary>
        Sub SetWidth(fID As Integer, width As Single)

        ''' <summary>
        ''' Adds a new group associated with a structure that will live at the given index.
        ''' </summary>
        ''' <param name="parentStructureIndex">index of the structure that will be associated with this group</param>
        ''' <returns>FID of the group</returns>
        ''' <remarks>
        ''' This method is not present in RasMap.
        ''' </remarks>
        Function AddNewGroup(parentStructureIndex As Integer, Optional groupName As String = "") As Integer

        ''' <summary>
        ''' Adds the association between a Group and a Structure.
        ''' </summary>
        ''' <remarks>
        ''' This method is not present in RasMap.
        ''' </remarks>
        Sub SetAssociatedStructure(fID As Integer, parentStructureIndex As Integer)

        ''' <summary>
        ''' Changes the previous parent structure index to the (new) parent structure index for the given group fid.
        ''' </summary>
        ''' <param name="fromStructureFID">the parent structure index before updating</param>
        ''' <param name="toStructureFID">the parent structure index after updating</param>
        ''' <remarks>
        ''' This method is not present in RasMap.
        ''' </remarks>
        Sub UpdateAssociations(fromStructureFID As Integer, toStructureFID As Integer)

        ''' <summary>
        ''' Associates the given groupFid with the given structure index.
        ''' </summary>
        ''' <remarks>
        ''' This method is not present in RasMap.
        ''' </remarks>
        Sub SetActualStructureIndex(fid As Integer, idx As Integer)

    End Interface

End Namespace
