''' <summary>
''' Specifies an autoshape.
''' </summary>
Public Enum MsoAutoShapeType
    ''' <summary>
    ''' A 16-pointed star.
    ''' </summary>
    msoShape16pointStar = 94

    ''' <summary>
    ''' A 24-pointed star.
    ''' </summary>
    msoShape24pointStar = 95

    ''' <summary>
    ''' A 32-pointed star.
    ''' </summary>
    msoShape32pointStar = 96

    ''' <summary>
    ''' A 4-pointed star.
    ''' </summary>
    msoShape4pointStar = 91

    ''' <summary>
    ''' A 5-pointed star.
    ''' </summary>
    msoShape5pointStar = 92

    ''' <summary>
    ''' An 8-pointed star.
    ''' </summary>
    msoShape8pointStar = 93

    ''' <summary>
    ''' The Back or Previous button.
    ''' </summary>
    msoShapeActionButtonBackorPrevious = 129

    ''' <summary>
    ''' The Beginning button.
    ''' </summary>
    msoShapeActionButtonBeginning = 131

    ''' <summary>
    ''' The blank button.
    ''' </summary>
    msoShapeActionButtonCustom = 125

    ''' <summary>
    ''' The Document button.
    ''' </summary>
    msoShapeActionButtonDocument = 134

    ''' <summary>
    ''' The End button.
    ''' </summary>
    msoShapeActionButtonEnd = 132

    ''' <summary>
    ''' The Forward or Next button.
    ''' </summary>
    msoShapeActionButtonForwardorNext = 130

    ''' <summary>
    ''' The Help button.
    ''' </summary>
    msoShapeActionButtonHelp = 127

    ''' <summary>
    ''' The Home button.
    ''' </summary>
    msoShapeActionButtonHome = 126

    ''' <summary>
    ''' The Information button.
    ''' </summary>
    msoShapeActionButtonInformation = 128

    ''' <summary>
    ''' The Movie button.
    ''' </summary>
    msoShapeActionButtonMovie = 136

    ''' <summary>
    ''' The Return button.
    ''' </summary>
    msoShapeActionButtonReturn = 133

    ''' <summary>
    ''' The Sound button.
    ''' </summary>
    msoShapeActionButtonSound = 135

    ''' <summary>
    ''' An arc.
    ''' </summary>
    msoShapeArc = 25

    ''' <summary>
    ''' A callout in the shape of a balloon.
    ''' </summary>
    msoShapeBalloon = 137

    ''' <summary>
    ''' An arrow with a right-angled bend.
    ''' </summary>
    msoShapeBentArrow = 41

    ''' <summary>
    ''' An arrow with an upward-pointing bend.
    ''' </summary>
    msoShapeBentUpArrow = 44

    ''' <summary>
    ''' A bevel.
    ''' </summary>
    msoShapeBevel = 15

    ''' <summary>
    ''' A block arc.
    ''' </summary>
    msoShapeBlockArc = 20

    ''' <summary>
    ''' A cylinder.
    ''' </summary>
    msoShapeCan = 13

    ''' <summary>
    ''' A chevron.
    ''' </summary>
    msoShapeChevron = 52

    ''' <summary>
    ''' A circular arrow.
    ''' </summary>
    msoShapeCircularArrow = 60

    ''' <summary>
    ''' A cloud-shaped callout.
    ''' </summary>
    msoShapeCloudCallout = 108

    ''' <summary>
    ''' A cross.
    ''' </summary>
    msoShapeCross = 11

    ''' <summary>
    ''' A cube.
    ''' </summary>
    msoShapeCube = 14

    ''' <summary>
    ''' A downward-curving arrow.
    ''' </summary>
    msoShapeCurvedDownArrow = 48

    ''' <summary>
    ''' A curved banner pointing down.
    ''' </summary>
    msoShapeCurvedDownRibbon = 100

    ''' <summary>
    ''' A left-curving arrow.
    ''' </summary>
    msoShapeCurvedLeftArrow = 46

    ''' <summary>
    ''' A right-curving arrow.
    ''' </summary>
    msoShapeCurvedRightArrow = 45

    ''' <summary>
    ''' An upward-curving arrow.
    ''' </summary>
    msoShapeCurvedUpArrow = 47

    ''' <summary>
    ''' A curved banner pointing up.
    ''' </summary>
    msoShapeCurvedUpRibbon = 99

    ''' <summary>
    ''' A diamond.
    ''' </summary>
    msoShapeDiamond = 4

    ''' <summary>
    ''' A donut.
    ''' </summary>
    msoShapeDonut = 18

    ''' <summary>
    ''' A pair of curly brackets.
    ''' </summary>
    msoShapeDoubleBrace = 27

    ''' <summary>
    ''' A pair of square brackets.
    ''' </summary>
    msoShapeDoubleBracket = 26

    ''' <summary>
    ''' A double wave.
    ''' </summary>
    msoShapeDoubleWave = 104

    ''' <summary>
    ''' A downward-pointing arrow.
    ''' </summary>
    msoShapeDownArrow = 36

    ''' <summary>
    ''' A callout with an arrow pointing down.
    ''' </summary>
    msoShapeDownArrowCallout = 56

    ''' <summary>
    ''' A banner pointing down.
    ''' </summary>
    msoShapeDownRibbon = 98

    ''' <summary>
    ''' A 14-point explosion.
    ''' </summary>
    msoShapeExplosion1 = 89

    ''' <summary>
    ''' A 7-point explosion.
    ''' </summary>
    msoShapeExplosion2 = 90

    ''' <summary>
    ''' An alternate-process flowchart symbol.
    ''' </summary>
    msoShapeFlowchartAlternateProcess = 62

    ''' <summary>
    ''' A card-shaped flowchart symbol.
    ''' </summary>
    msoShapeFlowchartCard = 75

    ''' <summary>
    ''' A collate flowchart symbol.
    ''' </summary>
    msoShapeFlowchartCollate = 79

    ''' <summary>
    ''' A connector flowchart symbol.
    ''' </summary>
    msoShapeFlowchartConnector = 73

    ''' <summary>
    ''' A data flowchart symbol.
    ''' </summary>
    msoShapeFlowchartData = 64

    ''' <summary>
    ''' A decision flowchart symbol.
    ''' </summary>
    msoShapeFlowchartDecision = 63

    ''' <summary>
    ''' A delay flowchart symbol.
    ''' </summary>
    msoShapeFlowchartDelay = 84

    ''' <summary>
    ''' A direct-access-storage flowchart symbol.
    ''' </summary>
    msoShapeFlowchartDirectAccessStorage = 87

    ''' <summary>
    ''' A display flowchart symbol.
    ''' </summary>
    msoShapeFlowchartDisplay = 88

    ''' <summary>
    ''' A document flowchart symbol.
    ''' </summary>
    msoShapeFlowchartDocument = 67

    ''' <summary>
    ''' An extract flowchart symbol.
    ''' </summary>
    msoShapeFlowchartExtract = 81

    ''' <summary>
    ''' An internal-storage flowchart symbol.
    ''' </summary>
    msoShapeFlowchartInternalStorage = 66

    ''' <summary>
    ''' A magnetic-disk flowchart symbol.
    ''' </summary>
    msoShapeFlowchartMagneticDisk = 86

    ''' <summary>
    ''' A manual-input flowchart symbol.
    ''' </summary>
    msoShapeFlowchartManualInput = 71

    ''' <summary>
    ''' A manual-operation flowchart symbol.
    ''' </summary>
    msoShapeFlowchartManualOperation = 72

    ''' <summary>
    ''' A merge flowchart symbol.
    ''' </summary>
    msoShapeFlowchartMerge = 82

    ''' <summary>
    ''' A multidocument flowchart symbol.
    ''' </summary>
    msoShapeFlowchartMultidocument = 68

    ''' <summary>
    ''' An off-page-connector flowchart symbol.
    ''' </summary>
    msoShapeFlowchartOffpageConnector = 74

    ''' <summary>
    ''' An Or flowchart symbol.
    ''' </summary>
    msoShapeFlowchartOr = 78

    ''' <summary>
    ''' A predefined-process flowchart symbol.
    ''' </summary>
    msoShapeFlowchartPredefinedProcess = 65

    ''' <summary>
    ''' A preparation flowchart symbol.
    ''' </summary>
    msoShapeFlowchartPreparation = 70

    ''' <summary>
    ''' A process flowchart symbol.
    ''' </summary>
    msoShapeFlowchartProcess = 61

    ''' <summary>
    ''' A punched-tape flowchart symbol.
    ''' </summary>
    msoShapeFlowchartPunchedTape = 76

    ''' <summary>
    ''' A sequential-access-storage flowchart symbol.
    ''' </summary>
    msoShapeFlowchartSequentialAccessStorage = 85

    ''' <summary>
    ''' A sort flowchart symbol.
    ''' </summary>
    msoShapeFlowchartSort = 80

    ''' <summary>
    ''' A stored-data flowchart symbol.
    ''' </summary>
    msoShapeFlowchartStoredData = 83

    ''' <summary>
    ''' A summing-junction flowchart symbol.
    ''' </summary>
    msoShapeFlowchartSummingJunction = 77

    ''' <summary>
    ''' A terminator flowchart symbol.
    ''' </summary>
    msoShapeFlowchartTerminator = 69

    ''' <summary>
    ''' A folded corner.
    ''' </summary>
    msoShapeFoldedCorner = 16

    ''' <summary>
    ''' A heart.
    ''' </summary>
    msoShapeHeart = 21

    ''' <summary>
    ''' A hexagon.
    ''' </summary>
    msoShapeHexagon = 10

    ''' <summary>
    ''' A horizontal scroll.
    ''' </summary>
    msoShapeHorizontalScroll = 102

    ''' <summary>
    ''' An isosceles triangle.
    ''' </summary>
    msoShapeIsoscelesTriangle = 7

    ''' <summary>
    ''' A left-pointing arrow.
    ''' </summary>
    msoShapeLeftArrow = 34

    ''' <summary>
    ''' A callout with an arrow pointing left.
    ''' </summary>
    msoShapeLeftArrowCallout = 54

    ''' <summary>
    ''' A left brace.
    ''' </summary>
    msoShapeLeftBrace = 31

    ''' <summary>
    ''' A left bracket.
    ''' </summary>
    msoShapeLeftBracket = 29

    ''' <summary>
    ''' A left-and-right-pointing arrow.
    ''' </summary>
    msoShapeLeftRightArrow = 37

    ''' <summary>
    ''' A callout with arrows pointing left and right.
    ''' </summary>
    msoShapeLeftRightArrowCallout = 57

    ''' <summary>
    ''' An arrow pointing left, up, and right.
    ''' </summary>
    msoShapeLeftRightUpArrow = 40

    ''' <summary>
    ''' An arrow pointing left and up.
    ''' </summary>
    msoShapeLeftUpArrow = 43

    ''' <summary>
    ''' A lightning bolt.
    ''' </summary>
    msoShapeLightningBolt = 22

    ''' <summary>
    ''' A callout line with one segment.
    ''' </summary>
    msoShapeLineCallout1 = 109

    ''' <summary>
    ''' A callout line with a vertical accent bar.
    ''' </summary>
    msoShapeLineCallout1AccentBar = 113

    ''' <summary>
    ''' A callout line with a border and a vertical accent bar.
    ''' </summary>
    msoShapeLineCallout1BorderandAccentBar = 121

    ''' <summary>
    ''' A callout with one segment and no border.
    ''' </summary>
    msoShapeLineCallout1NoBorder = 117

    ''' <summary>
    ''' A callout line with two segments.
    ''' </summary>
    msoShapeLineCallout2 = 110

    ''' <summary>
    ''' A callout line with two segments and a vertical accent bar.
    ''' </summary>
    msoShapeLineCallout2AccentBar = 114

    ''' <summary>
    ''' A callout line with two segments, a border, and a vertical accent bar.
    ''' </summary>
    msoShapeLineCallout2BorderandAccentBar = 122

    ''' <summary>
    ''' A callout line with two segments and no border.
    ''' </summary>
    msoShapeLineCallout2NoBorder = 118

    ''' <summary>
    ''' A callout line with three segments.
    ''' </summary>
    msoShapeLineCallout3 = 111

    ''' <summary>
    ''' A callout line with three segments and a vertical accent bar.
    ''' </summary>
    msoShapeLineCallout3AccentBar = 115

    ''' <summary>
    ''' A callout line with three segments, a border, and a vertical accent bar.
    ''' </summary>
    msoShapeLineCallout3BorderandAccentBar = 123

    ''' <summary>
    ''' A callout with three segments and no border.
    ''' </summary>
    msoShapeLineCallout3NoBorder = 119

    ''' <summary>
    ''' A callout with four segments.
    ''' </summary>
    msoShapeLineCallout4 = 112

    ''' <summary>
    ''' A callout with four segments, and a vertical accent bar.
    ''' </summary>
    msoShapeLineCallout4AccentBar = 116

    ''' <summary>
    ''' A callout with four segments, a border, and a vertical accent bar.
    ''' </summary>
    msoShapeLineCallout4BorderandAccentBar = 124

    ''' <summary>
    ''' A callout with four segments and no border.
    ''' </summary>
    msoShapeLineCallout4NoBorder = 120

    ''' <summary>
    ''' Mixed autoshape.
    ''' </summary>
    msoShapeMixed = -2

    ''' <summary>
    ''' A crescent moon.
    ''' </summary>
    msoShapeMoon = 24

    ''' <summary>
    ''' A circle/slash symbol.
    ''' </summary>
    msoShapeNoSymbol = 19

    ''' <summary>
    ''' An arrow with a notch in the tail.
    ''' </summary>
    msoShapeNotchedRightArrow = 50

    ''' <summary>
    ''' The shape is not a primitive shape.
    ''' </summary>
    msoShapeNotPrimitive = 138

    ''' <summary>
    ''' An octagon.
    ''' </summary>
    msoShapeOctagon = 6

    ''' <summary>
    ''' An oval.
    ''' </summary>
    msoShapeOval = 9

    ''' <summary>
    ''' A callout in the shape of an oval.
    ''' </summary>
    msoShapeOvalCallout = 107

    ''' <summary>
    ''' A parallelogram.
    ''' </summary>
    msoShapeParallelogram = 2

    ''' <summary>
    ''' A pentagon.
    ''' </summary>
    msoShapePentagon = 51

    ''' <summary>
    ''' A donut-shaped plaque.
    ''' </summary>
    msoShapePlaque = 28

    ''' <summary>
    ''' A four-way arrow.
    ''' </summary>
    msoShapeQuadArrow = 39

    ''' <summary>
    ''' A callout with arrows pointing in four directions.
    ''' </summary>
    msoShapeQuadArrowCallout = 59

    ''' <summary>
    ''' A rectangle.
    ''' </summary>
    msoShapeRectangle = 1

    ''' <summary>
    ''' A rectangular callout.
    ''' </summary>
    msoShapeRectangularCallout = 105

    ''' <summary>
    ''' A regular pentagon.
    ''' </summary>
    msoShapeRegularPentagon = 12

    ''' <summary>
    ''' A right-pointing arrow.
    ''' </summary>
    msoShapeRightArrow = 33

    ''' <summary>
    ''' A callout with an arrow pointing right.
    ''' </summary>
    msoShapeRightArrowCallout = 53

    ''' <summary>
    ''' A right brace.
    ''' </summary>
    msoShapeRightBrace = 32

    ''' <summary>
    ''' A right bracket.
    ''' </summary>
    msoShapeRightBracket = 30

    ''' <summary>
    ''' A right triangle.
    ''' </summary>
    msoShapeRightTriangle = 8

    ''' <summary>
    ''' A rectangle with rounded corners.
    ''' </summary>
    msoShapeRoundedRectangle = 5

    ''' <summary>
    ''' A callout in the shape of a rectangle with rounded corners.
    ''' </summary>
    msoShapeRoundedRectangularCallout = 106

    ''' <summary>
    ''' A smiling face.
    ''' </summary>
    msoShapeSmileyFace = 17

    ''' <summary>
    ''' A right-pointing arrow with a striped tail.
    ''' </summary>
    msoShapeStripedRightArrow = 49

    ''' <summary>
    ''' A sun.
    ''' </summary>
    msoShapeSun = 23

    ''' <summary>
    ''' A trapezoid.
    ''' </summary>
    msoShapeTrapezoid = 3

    ''' <summary>
    ''' An upward-pointing arrow.
    ''' </summary>
    msoShapeUpArrow = 35

    ''' <summary>
    ''' A callout with an arrow pointing up.
    ''' </summary>
    msoShapeUpArrowCallout = 55

    ''' <summary>
    ''' An arrow pointing up and down.
    ''' </summary>
    msoShapeUpDownArrow = 38

    ''' <summary>
    ''' A callout with arrows pointing up and down.
    ''' </summary>
    msoShapeUpDownArrowCallout = 58

    ''' <summary>
    ''' A banner pointing up.
    ''' </summary>
    msoShapeUpRibbon = 97

    ''' <summary>
    ''' A U-shaped arrow.
    ''' </summary>
    msoShapeUTurnArrow = 42

    ''' <summary>
    ''' A vertical scroll.
    ''' </summary>
    msoShapeVerticalScroll = 101

    ''' <summary>
    ''' A wave.
    ''' </summary>
    msoShapeWave = 103
End Enum
