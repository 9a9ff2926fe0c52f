''' <summary>
''' Command IDs for opening the sponsor, sponsor products and home pages.
''' </summary>
Friend Enum ECmdsSponsor
	SponsorHome
	SponsorsProductsPage
       WaspPadHomePage
       LordadorHomePage
End Enum
