' Values of DataClass.Product; EMC is a product other than those the files name (4 to 7).
Public Enum OBC_Product
    EMC = 8
End Enum
