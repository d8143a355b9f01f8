; Arithmetic and logic with their flags. Results go to 0x20 and up.
        list    p=16f877a
        #include <p16f877a.inc>
        org     0
        movlw   0x8F
        movwf   0x20
        movlw   0x71
        addwf   0x20, f         ; 0x8F + 0x71 = 0x100: 0x20 = 0, C, DC and Z set
        movf    STATUS, w
        andlw   0x07
        movwf   0x21            ; 0x07
        movlw   0x10
        movwf   0x22
        movlw   0x20
        subwf   0x22, f         ; 0x10 - 0x20 = 0xF0 with a borrow: C clear, DC set
        movf    STATUS, w
        andlw   0x07
        movwf   0x23            ; 0x02
        movlw   0x03
        sublw   0x05            ; 5 - 3 = 2, no borrow: C set
        movwf   0x24            ; 0x02
        movf    STATUS, w
        andlw   0x01
        movwf   0x25            ; 0x01
        movlw   0xF0
        andlw   0x3C            ; 0x30
        iorlw   0x01            ; 0x31
        xorlw   0xFF            ; 0xCE
        addlw   0x02            ; 0xD0
        movwf   0x26            ; 0xD0
        comf    0x26, w         ; W = 0x2F, 0x26 unchanged
        movwf   0x27            ; 0x2F
        clrf    0x28
        decf    0x28, f         ; 0xFF
        incf    0x28, w         ; W = 0, Z set
        btfsc   STATUS, Z
        bsf     0x29, 0         ; 0x29 = 1
        clrw
        iorwf   0x27, w         ; W = 0x2F
        xorwf   0x26, f         ; 0x26 = 0xD0 ^ 0x2F = 0xFF
        andwf   0x26, w         ; W = 0x2F
        movwf   0x2A            ; 0x2F
        goto    $
        end
