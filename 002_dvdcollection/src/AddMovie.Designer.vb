Partial Class AddMovie
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblDirector As System.Windows.Forms.Label
    Friend WithEvents lblTrailerUrl As System.Windows.Forms.Label
    Friend WithEvents lblMPAARating As System.Windows.Forms.Label
    Friend WithEvents lblActors As System.Windows.Forms.Label
End Class
