' Stand-in for AutoCAD's Sheet Set Manager API (ACSMCOMPONENTS24Lib), which can't be had here:
' the component classes (sheet set, subsets, sheets, custom properties, references), plain objects
' with only the members the plug-in calls. AcSmManager.vb reads and writes them as .dst files.

Namespace ACSMCOMPONENTS24Lib

    Public Enum PropertyFlags
        CUSTOM_SHEETSET_PROP = 1
        CUSTOM_SHEET_PROP = 2
    End Enum

    Public Interface IAcSmComponent
        Function GetName() As String
        Function GetCustomPropertyBag() As AcSmCustomPropertyBag
    End Interface

    Public Interface IAcSmEnumComponent
        ''' <summary>The next subset or sheet; Nothing at the end.</summary>
        Function [Next]() As IAcSmComponent
    End Interface

    Public Interface IAcSmSubset
        Inherits IAcSmComponent
        Function GetNewSheetLocation() As AcSmFileReference
        Sub SetNewSheetLocation(ref As AcSmFileReference)
        Function GetDefDwtLayout() As AcSmAcDbLayoutReference
        Sub SetDefDwtLayout(ref As AcSmAcDbLayoutReference)
        Function CreateSubset(name As String, desc As String) As AcSmSubset
        Function ImportSheet(layoutRef As AcSmAcDbLayoutReference) As AcSmSheet
        Sub InsertComponent(newComponent As IAcSmComponent, beforeComponent As IAcSmComponent)
        Function GetSheetEnumerator() As IAcSmEnumComponent
    End Interface

    Friend Module Ids
        Friend Function NewId() As String
            Return "g" & Guid.NewGuid.ToString
        End Function
    End Module

    ''' <summary>What a sheet set and a subset have in common; both delegate to it.</summary>
    Friend Class SubsetContent
        Friend Id As String = NewId()
        Friend Name As String = ""
        Friend Desc As String = ""
        Friend Bag As New AcSmCustomPropertyBag
        Friend NewSheetLocation As AcSmFileReference
        Friend DefDwtLayout As AcSmAcDbLayoutReference
        Friend ReadOnly Children As New List(Of IAcSmComponent)
        Friend SheetSet As AcSmSheetSet

        Friend Function CreateSubset(name As String, desc As String) As AcSmSubset
            Dim subset As New AcSmSubset(SheetSet)
            subset.SetName(name)
            subset.SetDesc(desc)
            Children.Add(subset)
            Return subset
        End Function

        Friend Function ImportSheet(layoutRef As AcSmAcDbLayoutReference) As AcSmSheet
            If layoutRef Is Nothing Then Throw New ArgumentNullException(NameOf(layoutRef))
            Dim sheet As New AcSmSheet With {.Layout = layoutRef}
            Dim setBag = SheetSet.Content.Bag
            For i As Integer = 0 To setBag.Names.Count - 1
                Dim definition = setBag.Values(i)
                If definition.Flags = PropertyFlags.CUSTOM_SHEET_PROP Then
                    sheet.Bag.SetProperty(setBag.Names(i), New AcSmCustomPropertyValue With {.Value = definition.Value, .Flags = definition.Flags})
                End If
            Next
            Return sheet
        End Function

        Friend Sub InsertComponent(newComponent As IAcSmComponent, beforeComponent As IAcSmComponent)
            If Not (TypeOf newComponent Is AcSmSubset OrElse TypeOf newComponent Is AcSmSheet) Then
                Throw New ArgumentException("Only a subset or a sheet can be inserted.", NameOf(newComponent))
            End If
            If Children.Contains(newComponent) Then Throw New InvalidOperationException("The component is already inserted.")
            If beforeComponent Is Nothing Then
                Children.Add(newComponent)
            Else
                Dim index As Integer = Children.IndexOf(beforeComponent)
                If index < 0 Then Throw New ArgumentException("The component to insert before is not in this subset.", NameOf(beforeComponent))
                Children.Insert(index, newComponent)
            End If
        End Sub
    End Class

    Friend Class ComponentEnumerator
        Implements IAcSmEnumComponent
        Private ReadOnly items As IAcSmComponent()
        Private position As Integer

        Friend Sub New(children As List(Of IAcSmComponent))
            items = children.ToArray()
        End Sub

        Public Function [Next]() As IAcSmComponent Implements IAcSmEnumComponent.Next
            If position >= items.Length Then Return Nothing
            position += 1
            Return items(position - 1)
        End Function
    End Class

    ''' <summary>The sheet set: the top subset, with the sheet set's own properties.</summary>
    Public Class AcSmSheetSet
        Inherits AcSmSubset
        Friend ProjectName As String = ""
        Friend ProjectNumber As String = ""
        Friend ProjectPhase As String = ""
        Friend AltPageSetups As AcSmAcDbLayoutReference
        Friend DefLabelBlk As AcSmAcDbBlockRecordReference
        Friend Resources As New AcSmResources
        Friend CalloutBlocks As New AcSmCalloutBlocks

        Friend Sub New()
            MyBase.New(Nothing)
            Content.SheetSet = Me
        End Sub

        Public Sub SetProjectName(name As String)
            ProjectName = If(name, "")
        End Sub
        Public Sub SetProjectNumber(number As String)
            ProjectNumber = If(number, "")
        End Sub
        Public Sub SetProjectPhase(phase As String)
            ProjectPhase = If(phase, "")
        End Sub
        Public Sub SetAltPageSetups(ref As AcSmAcDbLayoutReference)
            AltPageSetups = ref
        End Sub
        Public Sub SetDefLabelBlk(ref As AcSmAcDbBlockRecordReference)
            DefLabelBlk = ref
        End Sub
        Public Function GetResources() As AcSmResources
            Return Resources
        End Function
        Public Function GetCalloutBlocks() As AcSmCalloutBlocks
            Return CalloutBlocks
        End Function
    End Class

    Public Class AcSmSubset
        Implements IAcSmSubset
        Friend ReadOnly Content As New SubsetContent

        Friend Sub New(sheetSet As AcSmSheetSet)
            Content.SheetSet = sheetSet
        End Sub

        Public Sub SetName(name As String)
            Content.Name = If(name, "")
        End Sub
        Public Sub SetDesc(desc As String)
            Content.Desc = If(desc, "")
        End Sub

        Public Function GetName() As String Implements IAcSmComponent.GetName
            Return Content.Name
        End Function
        Public Function GetCustomPropertyBag() As AcSmCustomPropertyBag Implements IAcSmComponent.GetCustomPropertyBag
            Return Content.Bag
        End Function
        Public Function GetNewSheetLocation() As AcSmFileReference Implements IAcSmSubset.GetNewSheetLocation
            Return Content.NewSheetLocation
        End Function
        Public Sub SetNewSheetLocation(ref As AcSmFileReference) Implements IAcSmSubset.SetNewSheetLocation
            Content.NewSheetLocation = ref
        End Sub
        Public Function GetDefDwtLayout() As AcSmAcDbLayoutReference Implements IAcSmSubset.GetDefDwtLayout
            Return Content.DefDwtLayout
        End Function
        Public Sub SetDefDwtLayout(ref As AcSmAcDbLayoutReference) Implements IAcSmSubset.SetDefDwtLayout
            Content.DefDwtLayout = ref
        End Sub
        Public Function CreateSubset(name As String, desc As String) As AcSmSubset Implements IAcSmSubset.CreateSubset
            Return Content.CreateSubset(name, desc)
        End Function
        Public Function ImportSheet(layoutRef As AcSmAcDbLayoutReference) As AcSmSheet Implements IAcSmSubset.ImportSheet
            Return Content.ImportSheet(layoutRef)
        End Function
        Public Sub InsertComponent(newComponent As IAcSmComponent, beforeComponent As IAcSmComponent) Implements IAcSmSubset.InsertComponent
            Content.InsertComponent(newComponent, beforeComponent)
        End Sub
        Public Function GetSheetEnumerator() As IAcSmEnumComponent Implements IAcSmSubset.GetSheetEnumerator
            Return New ComponentEnumerator(Content.Children)
        End Function
    End Class

    Public Class AcSmSheet
        Implements IAcSmComponent
        Friend Id As String = NewId()
        Friend Number As String = ""
        Friend Title As String = ""
        Friend Desc As String = ""
        Friend RevisionNumber As String = ""
        Friend RevisionDate As String = ""
        Friend IssuePurpose As String = ""
        Friend Category As String = ""
        Friend Bag As New AcSmCustomPropertyBag
        Friend Layout As AcSmAcDbLayoutReference

        Friend Sub New()
        End Sub

        Public Sub SetNumber(number As String)
            Me.Number = If(number, "")
        End Sub
        Public Sub SetTitle(title As String)
            Me.Title = If(title, "")
        End Sub
        Public Sub SetDesc(desc As String)
            Me.Desc = If(desc, "")
        End Sub
        Public Sub SetRevisionNumber(number As String)
            RevisionNumber = If(number, "")
        End Sub
        Public Sub SetRevisionDate(revisionDate As String)
            Me.RevisionDate = If(revisionDate, "")
        End Sub
        Public Sub SetIssuePurpose(purpose As String)
            IssuePurpose = If(purpose, "")
        End Sub
        Public Sub SetCategory(category As String)
            Me.Category = If(category, "")
        End Sub

        ''' <summary>A sheet's name is its title.</summary>
        Public Function GetName() As String Implements IAcSmComponent.GetName
            Return Title
        End Function
        Public Function GetCustomPropertyBag() As AcSmCustomPropertyBag Implements IAcSmComponent.GetCustomPropertyBag
            Return Bag
        End Function
    End Class

    ''' <summary>Custom properties by name (case-sensitive), in the order they were first set.</summary>
    Public Class AcSmCustomPropertyBag
        Friend Id As String = NewId()
        Friend ReadOnly Names As New List(Of String)
        Friend ReadOnly Values As New List(Of AcSmCustomPropertyValue)

        Friend Sub New()
        End Sub

        Public Sub SetProperty(name As String, value As AcSmCustomPropertyValue)
            If String.IsNullOrEmpty(name) Then Throw New ArgumentException("A custom property needs a name.", NameOf(name))
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            Dim index As Integer = Names.IndexOf(name)
            If index < 0 Then
                Names.Add(name)
                Values.Add(value)
            Else
                Values(index) = value
            End If
        End Sub
    End Class

    Public Class AcSmCustomPropertyValue
        Friend Id As String = NewId()
        Friend Value As Object
        Friend Flags As PropertyFlags

        ''' <summary>
        ''' Empty in this stub, so the value is tied to no owner, unlike AutoCAD's API, where
        ''' InitNew initializes a new object with its owner.
        ''' </summary>
        Public Sub InitNew(owner As Object)
        End Sub
        Public Sub SetValue(value As Object)
            Me.Value = value
        End Sub
        Public Sub SetFlags(flags As PropertyFlags)
            Me.Flags = flags
        End Sub
    End Class

    ''' <summary>
    ''' A file; the references to an object in a drawing add the object's name. The element name
    ''' in the file is the class name.
    ''' </summary>
    Public Class AcSmFileReference
        Friend Id As String = NewId()
        Friend FileName As String = ""
        Friend Name As String = ""

        ''' <summary>
        ''' Empty in this stub, as for the custom property value, so the reference is tied to no
        ''' owner, unlike AutoCAD's InitNew, which initializes the object with its owner.
        ''' </summary>
        Public Sub InitNew(owner As Object)
        End Sub
        Public Sub SetFileName(name As String)
            FileName = If(name, "")
        End Sub
        Public Function GetFileName() As String
            Return FileName
        End Function
    End Class

    <ComVisible(True), Guid("6F1C2A4E-3B7D-4E0A-9C58-2D41B7E93A10")>
    Public Class AcSmAcDbLayoutReference
        Inherits AcSmFileReference
        Public Sub SetName(name As String)
            Me.Name = If(name, "")
        End Sub
        Public Function GetName() As String
            Return Name
        End Function
    End Class

    Public Class AcSmAcDbBlockRecordReference
        Inherits AcSmFileReference
        Public Sub SetName(name As String)
            Me.Name = If(name, "")
        End Sub
        Public Function GetName() As String
            Return Name
        End Function
    End Class

    Public Class AcSmResources
        Friend Id As String = NewId()
        Friend ReadOnly Items As New List(Of AcSmFileReference)

        Friend Sub New()
        End Sub

        Public Sub Add(ref As AcSmFileReference)
            If ref Is Nothing Then Throw New ArgumentNullException(NameOf(ref))
            Items.Add(ref)
        End Sub
    End Class

    Public Class AcSmCalloutBlocks
        Friend Id As String = NewId()
        Friend ReadOnly Items As New List(Of AcSmAcDbBlockRecordReference)

        Friend Sub New()
        End Sub

        Public Sub Add(ref As AcSmAcDbBlockRecordReference)
            If ref Is Nothing Then Throw New ArgumentNullException(NameOf(ref))
            Items.Add(ref)
        End Sub
    End Class

End Namespace
