Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
''' <summary>
''' Default feature list.
''' </summary>
Public NotInheritable Class FeatureManager
    ''' <summary>
    ''' The constructor is private because all members are Shared.
    ''' </summary>
    Private Sub New()

    End Sub


    ''' <summary>
    ''' Becomes True only after LoadFromConfigurationManager finishes both AddRange calls.
    ''' </summary>
    Private Shared _initialized As Boolean = False

#Region "Public Static properties"

    ''' <summary>
    ''' Gets or sets the features.  NOT the default features.
    ''' </summary>
    ''' <value>The features.</value>
    Public Shared Property FeatureCollection() As NamedConfigurationNodeCollection(Of FeatureInfo) = New NamedConfigurationNodeCollection(Of FeatureInfo)()

    ''' <summary>
    ''' Gets the default features
    ''' </summary>
    ''' <value>The default features.</value>
    Public Shared Property DefaultFeatures() As NamedConfigurationNodeCollection(Of FeatureInfo) = New NamedConfigurationNodeCollection(Of FeatureInfo)()

    Public Shared ReadOnly Property IsInitialized As Boolean
        Get
            Return _initialized
        End Get
    End Property
#End Region

#Region "Public Static methods"

    ''' <summary>
    ''' Loads the features from the Configuration Manager.
    ''' </summary>
    Public Shared Sub LoadFromConfigurationManager()
        ' Clearing first makes a reload replace the lists rather than append to them. If a load
        ' step throws, the lists may be left empty or partly filled, and IsInitialized keeps its
        ' previous value.
        FeatureCollection.Clear()
        DefaultFeatures.Clear()
        FeatureCollection.AddRange(ConfigurationManager.Instance.FeatureInfos)
        DefaultFeatures.AddRange(ConfigurationManager.Instance.DefaultFeatureInfos)

        _initialized = True
    End Sub


    ''' <summary>
    ''' Create a copy of the list of features with the description strings empty.
    ''' </summary>
    ''' <param name="features"></param>
    ''' <returns></returns>
    Public Shared Function CloneWithNoDescriptions(ByVal features As IEnumerable(Of FeatureInfo)) As NamedConfigurationNodeCollection(Of FeatureInfo)
        ' Nothing in gives Nothing out. This also ends the recursion, which is only entered for
        ' non-null SubFeatures.
        If features Is Nothing Then
            Return Nothing
        End If

        Dim newList As New NamedConfigurationNodeCollection(Of FeatureInfo)
        For Each feature As FeatureInfo In features
            ' Only IsVisible, Name and SubFeatures are copied. Every other property keeps the
            ' default of a new FeatureInfo, and nested levels are new objects too.
            Dim newFeature As New FeatureInfo() With {
                .IsVisible = feature.IsVisible
            }
            newFeature.Name = feature.Name
            If feature.SubFeatures IsNot Nothing Then
                newFeature.SubFeatures = CloneWithNoDescriptions(feature.SubFeatures).ToArray()
            End If
            newList.Add(newFeature)
        Next

        Return newList
    End Function

    ''' <summary>
    ''' Merges the user and default features.
    ''' </summary>
    ''' <param name="defaultFeatures">The default features.</param>
    ''' <param name="userFeatures">The user features.</param>
    ''' <returns>The merged features.</returns>
    Public Shared Function MergeFeatures(ByVal defaultFeatures As IEnumerable(Of FeatureInfo), ByVal userFeatures As IEnumerable(Of FeatureInfo)) As FeatureInfo()
        ' Null defaults give Nothing. Null user features return the default instances themselves,
        ' without cloning.
        If defaultFeatures Is Nothing Then
            Return Nothing
        End If

        If userFeatures Is Nothing Then
            Return defaultFeatures.ToArray()
        End If

        ' The call below converts the arrays first to collections then back into arrays.
        Return MergeFeatures(New NamedConfigurationNodeCollection(Of FeatureInfo) _
                (defaultFeatures), New NamedConfigurationNodeCollection(Of FeatureInfo) _
                (userFeatures)).ToArray()
    End Function

    ''' <summary>
    ''' Merges the user and default features.
    ''' </summary>
    ''' <param name="defaultFeatures">The default features.</param>
    ''' <param name="userFeatures">The user features.</param>
    ''' <returns>The merged features.</returns>
    Public Shared Function MergeFeatures(ByVal defaultFeatures As NamedConfigurationNodeCollection(Of FeatureInfo), ByVal userFeatures As NamedConfigurationNodeCollection(Of FeatureInfo)) As NamedConfigurationNodeCollection(Of FeatureInfo)
        Dim mergedFeatures As New NamedConfigurationNodeCollection(Of FeatureInfo)
        ' The result follows the order of the defaults. User features whose name is not among the
        ' defaults are dropped.
        For Each defaultFeature As FeatureInfo In defaultFeatures
            Dim mergedFeature As FeatureInfo

            ' The following check assures us that a later manipulation of the Feature
            ' is only done on a clone of the feature.  This is necessary to assure
            ' we don't manipulate the static list of features.
            If defaultFeature.IsReadOnly Then
                ' Read-only defaults are cloned before IsVisible is changed. Defaults that are not
                ' read-only are changed in place and returned, so the caller's objects are
                ' altered.
                mergedFeature = defaultFeature.Clone()
            Else
                mergedFeature = defaultFeature
            End If

            ' Get user defined feature
            Dim userFeature As FeatureInfo = userFeatures(mergedFeature.Name)
            ' No user entry for this name keeps the default visibility.
            If (userFeature IsNot Nothing) Then
                mergedFeature.IsVisible = userFeature.IsVisible

                If (mergedFeature.SubFeatures IsNot Nothing) AndAlso (userFeature.SubFeatures IsNot Nothing) Then
                    mergedFeature.SubFeatures = MergeFeatures(mergedFeature.SubFeatures, userFeature.SubFeatures)
                End If
            End If

            mergedFeatures.Add(mergedFeature)
        Next

        Return mergedFeatures
    End Function

    ''' <summary>
    ''' Gets the named feature.
    ''' </summary>
    ''' <param name="featureName">Name of the feature.</param>
    ''' <param name="features">The features.</param>
    ''' <returns>The named feature if found.</returns>
    Public Shared Function GetFeature(ByVal featureName As String, ByVal features As NamedConfigurationNodeCollection(Of FeatureInfo)) As FeatureInfo
        Dim featureInfo As FeatureInfo = Nothing

        ' A match at this level wins before any sub-feature is searched. After that the search
        ' goes depth-first in list order and stops at the first match.
        If Not (features(featureName) Is Nothing) Then
            featureInfo = features(featureName)
        Else
            For Each listfeature As FeatureInfo In features
                If listfeature.SubFeatures IsNot Nothing Then
                    featureInfo = GetFeature(featureName, New NamedConfigurationNodeCollection(Of FeatureInfo)(listfeature.SubFeatures))

                    If Not (featureInfo Is Nothing) Then
                        Exit For
                    End If

                End If
            Next
        End If

        Return featureInfo
    End Function

    ''' <summary>
    ''' Determines whether [is feature visible] [the specified feature name].
    ''' </summary>
    ''' <param name="featureName">Name of the feature.</param>
    ''' <returns><rc>true</rc> if [is feature visible] [the specified feature name]; otherwise, <rc>false</rc>.</returns>
    Public Shared Function IsFeatureVisible(ByVal featureName As String) As Boolean
        ' A null or empty name is treated as visible.
        If String.IsNullOrEmpty(featureName) Then
            ' This probably will never occur.
            Return True
        End If

        ' The user's features are searched first, including nested levels, and the defaults only
        ' when there is no match, so a user entry overrides the default.
        Dim featureInfo As FeatureInfo = FeatureManager.GetFeature(featureName, FeatureCollection)

        If featureInfo Is Nothing Then
            ' if it is not in the user's collection, look in the default collection.
            featureInfo = FeatureManager.GetFeature(featureName, DefaultFeatures)
        End If

        If featureInfo IsNot Nothing Then
            Return featureInfo.IsVisible
        Else
            ' a feature not found in the defaults...probably due to no */features node in the config
            ' file.  In this case, we'll consider ALL features to not be visible.
            Return False
        End If
    End Function
#End Region


End Class
End Namespace
